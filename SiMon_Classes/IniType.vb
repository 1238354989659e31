''' <summary>
''' Format of a database settings file: simon.ini (key=value) or simon.jini (JSON).
''' </summary>
Public Enum IniType
    ini = 0
    json = 1
End Enum
