''' <summary>
''' A macro template: code that macros are built from, with its metadata in a "'Meta: {json}" line.
''' </summary>
Public Class clsMacroVorlage
    Inherits clsMacroBase
    Implements IDevOpsChangeable(Of clsMacroVorlage)

    Public Function ShallowEquals(other As clsMacroVorlage) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsMacroVorlage).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Overrides Function GetDevOpsSaveType() As DevOpsSaveType
        Return DevOpsSaveType.MacroTemplates
    End Function
End Class
