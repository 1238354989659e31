''' <summary>
''' The colour theme of the client. Smooth is stored as Dark; DarkTheme is the name the settings
''' screen uses for Dark. Auto follows the system.
''' </summary>
Public Enum CurrentAppTheme
    Dark = 0
    LightTheme = 1
    Smooth = 2
    Auto = 3
    DarkTheme = Dark
End Enum
