Imports WebSockets.Common

Public Class clsWSInitInfo

    Public targetIP As String = ""
    ''' <summary>
    ''' Defaults used by GetWSURL unless overwritten: port 80 and the "simon" channel.
    ''' </summary>
    Public targetPort As Integer = 80
    Public targetChannel As String = "simon"

    Public networkname As String = ""
    Public isHost As Boolean = False

    Public logginObj As WebSocketLogger = Nothing
    Public isRemoteConnection As Boolean = False
    Public forceRouterConnection As Boolean = False

    Public AllowedCrossNetworks As String = "*"

    Public Function GetWSURL() As String
        Return "ws://" + targetIP + ":" + CStr(targetPort) + "/" + targetChannel
    End Function

End Class
