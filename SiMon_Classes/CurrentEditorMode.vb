''' <summary>
''' Mode of the schema editor.
''' </summary>
Public Enum CurrentEditorMode
    None = 0
    Selecting
End Enum
