Imports System.ComponentModel

''' <summary>
''' What a macro (clsMacro) and a macro template (clsMacroVorlage) share: the code, its parameter
''' values and the names. sName identifies the item.
''' </summary>
Public MustInherit Class clsMacroBase
    Implements INotifyPropertyChanged, IDevOpsChangeable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private m_ID As Long
    Private m_sName As String
    Private m_bez As String
    Private m_MacroText As String

    Public Property ID As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property bez As String
        Get
            Return m_bez
        End Get
        Set(value As String)
            m_bez = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' The code. It may start with a "'TriggerDK: a, b" line and hold a "'Meta: {json}" line.
    ''' </summary>
    <ShallowEqualProperty(True, True)>
    Public Property MacroText As String
        Get
            Return m_MacroText
        End Get
        Set(value As String)
            m_MacroText = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Parameter values; the first is parameter 1.
    ''' </summary>
    Public Property ParamValues As New List(Of String)

    ''' <summary>
    ''' Value of parameter paramNumber (1-based), or "" when it is not set.
    ''' </summary>
    Public Function GetParamValue(paramNumber As Integer) As String
        If paramNumber < 1 OrElse ParamValues Is Nothing OrElse paramNumber > ParamValues.Count Then Return ""
        Return ParamValues(paramNumber - 1)
    End Function

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        sName = identifierValues(0)
    End Sub

    Public MustOverride Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
End Class
