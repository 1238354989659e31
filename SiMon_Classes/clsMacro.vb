''' <summary>
''' A macro as the host stores it: its code, the template it is built from and its parameter values.
''' </summary>
Public Class clsMacro
    Inherits clsMacroBase
    Implements IDevOpsChangeable(Of clsMacro)

    Private m_refMacroVorlage As String

    ''' <summary>
    ''' sName of the macro template this macro is built from; blank for a macro without one.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property refMacroVorlage As String
        Get
            Return m_refMacroVorlage
        End Get
        Set(value As String)
            m_refMacroVorlage = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Function ShallowEquals(other As clsMacro) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsMacro).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Overrides Function GetDevOpsSaveType() As DevOpsSaveType
        Return DevOpsSaveType.Macros
    End Function
End Class
