''' <summary>
''' Value type holding replacement text, an integer flag and a private set of include names, with
''' Empty as a shared instance of empty text and zero.
''' </summary>
Public Structure ReplaceResult
    Public Shared ReadOnly Empty As ReplaceResult = New ReplaceResult("", 0)
    Public ReadOnly Replacement As String
    Public ReadOnly MayBeStatic As Integer
    Public ReadOnly Includes As HashSet(Of String)

    Public Sub New(ByVal replacement As String, ByVal mayBeStatic As Integer, Optional ByVal includes As HashSet(Of String) = Nothing)
        Me.Replacement = replacement
        Me.MayBeStatic = mayBeStatic
        ' A new set is always created and filled from the argument, so later changes to the
        ' caller's set do not leak in; a default-initialised structure still has Includes as
        ' Nothing.
        Me.Includes = New HashSet(Of String)
        If includes IsNot Nothing Then
            For Each i As String In includes
                Me.Includes.Add(i)
            Next
        End If
    End Sub

End Structure
