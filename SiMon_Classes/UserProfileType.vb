''' <summary>
''' How a profile reaches its host. Lokal connects directly; Online goes through the router.
''' Local, REMOTE and RemoteWebservice are the names other screens use for the same two kinds.
''' Simple, Extended and LAN are the kinds a profile start-up string can name.
''' </summary>
Public Enum UserProfileType
    Lokal = 0
    Online = 1
    Simple = 2
    Extended = 3
    LAN = 4
    Local = Lokal
    REMOTE = Online
    RemoteWebservice = Online
End Enum
