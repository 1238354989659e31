''' <summary>
''' Receivers of a push notification that the host sends.
''' </summary>
<Flags>
Public Enum PushTarget
    None = 0
End Enum
