' Variant of clsXNSystem built on the same clsXNSystemBase fields, identified by BEZ and compared
' through ShallowCompareHelper. It is always saved as XNSystemHistory, even when BEZ matches the
' common macro code name.
Imports OneOf
Imports OneOf.Types

Public Class clsXNSystemHistory
    Inherits clsXNSystemBase
    Implements IDevOpsChangeable(Of clsXNSystemHistory)

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsXNSystemHistory).SetIdentifier
        ' A null or empty array leaves BEZ unchanged; values after the first are ignored.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then
            Return
        End If
        BEZ = identifierValues(0)
    End Sub
    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsXNSystemHistory).GetDevOpsSaveType
        Return DevOpsSaveType.XNSystemHistory
    End Function
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsXNSystemHistory).GetIdentifier
        Return BEZ
    End Function

    Public Function ShallowEquals(other As clsXNSystemHistory) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsXNSystemHistory).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsXNSystemHistory)(Me, other)
    End Function
End Class
