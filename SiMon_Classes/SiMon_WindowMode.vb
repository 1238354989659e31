''' <summary>
''' Two window modes, EditMode being zero and so the default value.
''' </summary>
Public Enum SiMon_WindowMode
    EditMode
    ViewMode
End Enum
