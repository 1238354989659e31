' Record identified by BEZ that takes part in DevOps change handling; its fields and change
' notification come from clsXNSystemBase. Comparison goes through ShallowCompareHelper. One entry
' is treated specially: the one named by MacroCommonCodeName is saved as common macro code instead
' of as an ordinary entry.
Imports OneOf
Imports OneOf.Types

Public Class clsXNSystem
    Inherits clsXNSystemBase
    Implements IDevOpsChangeable(Of clsXNSystem)

    ''' <summary>
    ''' Macrocode which is marked as Common code for all
    ''' </summary>
    Public Const MacroCommonCodeName As String = "macrocode"

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsXNSystem).SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then
            Return
        End If
        BEZ = identifierValues(0)
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsXNSystem).GetIdentifier
        Return BEZ
    End Function

    Public Function ShallowEquals(other As clsXNSystem) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsXNSystem).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsXNSystem)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsXNSystem).GetDevOpsSaveType
        ' Case is ignored, so a BEZ of "MacroCode" gives CommonMacroCode, while "macrocode2" or an
        ' empty BEZ gives XNSystem.
        If Not String.IsNullOrWhiteSpace(BEZ) AndAlso String.Equals(BEZ, MacroCommonCodeName, StringComparison.InvariantCultureIgnoreCase) Then
            Return DevOpsSaveType.CommonMacroCode
        Else
            Return DevOpsSaveType.XNSystem
        End If
    End Function
End Class
