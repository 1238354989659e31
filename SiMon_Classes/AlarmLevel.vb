''' <summary>
''' Alarm levels with explicit, spaced values from Unhandled at zero to Severe at 10000.
''' </summary>
Public Enum AlarmLevel
    Unhandled = 0
    Info = 100
    Warning = 2000
    Alarm = 3000
    Severe = 10000
End Enum
