''' <summary>
''' Holds the UDP listen IP and the cached IP string.
''' </summary>
Public Class UDPInformation

    Public Property ListenIP As String
    Public Property CachedIPs As String

End Class
