Public Module CurrentEditorModeExtensions

    ''' <summary>
    ''' Gets whether the specified editor mode should have a second editor bar.
    ''' </summary>
    ''' <param name="editorMode">the current editor mode.</param>
    ''' <returns>true if a second editor bar should be shown for the specified editor mode.</returns>
    <Runtime.CompilerServices.Extension>
    Public Function HasSecondEditorBar(editorMode As CurrentEditorMode) As Boolean
        ' Only the Selecting mode shows a second editor bar.
        Select Case editorMode
            Case CurrentEditorMode.Selecting
                Return True
            Case Else
                Return False
        End Select
    End Function
End Module
