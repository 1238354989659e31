''' <summary>
''' Defines some shortcuts which we can later add explicit UI Shortcuts for
''' </summary>
''' <remarks></remarks>
Public Enum SiMon_Shortcut

    ''' <summary>
    ''' User wants to "save" the current config (original name from the application name)
    ''' </summary>
    SaveApplication ' "FileSave"

    ''' <summary>
    ''' Deletes the currently selected Item
    ''' </summary>
    DeleteItem

End Enum
