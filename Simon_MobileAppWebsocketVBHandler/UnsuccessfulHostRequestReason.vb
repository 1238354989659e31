''' <summary>
''' Why a host request failed. A login result carries a reason and a detail reason, e.g.
''' CouldNotLogin with the detail Timeout. Unknown is zero, the value of a reason never set.
''' </summary>
Public Enum UnsuccessfulHostRequestReason
    Unknown = 0
    SocketWasNull
    CouldNotConnectSocket
    CouldNotLogin
    Timeout
    NoPayload
    Cancelled
    CouldNotDecodeRsaPublicKey
    CouldNotAqcuirePassword
    ''' <summary>The login screens' name for Cancelled.</summary>
    UserCancelledLogin = Cancelled
    ''' <summary>The login screens' name for Timeout.</summary>
    LoginRequestTimedOut = Timeout
End Enum
