''' <summary>
''' Alarm-raising permission states; None is zero, the default for unset fields.
''' </summary>
Public Enum RaiseAlarmPermission
    None
    Unlocked
    Expired
End Enum
