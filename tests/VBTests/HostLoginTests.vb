Imports System.Net
Imports System.Threading
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports WebSockets.Server

Public Class HostLoginTests

    <Fact>
    Public Async Function LogsInDirectlyAndThroughTheRouter() As Task
        Using servers As New HostStandInServers(withRouter:=True)
            Dim login As IHostLogin = servers.NewLogin()
            Dim direct = Await login.TryLoginAsync("127.0.0.1", False, "alice", "pw-alice")
            Assert.True(direct.WasSuccessful)
            Assert.Equal("Main", direct.StartupSchema)
            Assert.Equal("tagA", direct.UserXamlTag)
            Assert.Equal(enumConnectionInformation.LocallyConnected, direct.ResultingSocket.ConnectionInformationEnumValue)
            direct.ResultingSocket.ManuallyClose()

            Dim routed = Await servers.NewLogin().TryLoginAsync(servers.Network, True, "alice", "pw-alice", New clsHostLoginOptions With {.ForceRouter = True})
            Assert.True(routed.WasSuccessful)
            Assert.Equal("Main", routed.StartupSchema)
            Assert.Equal(enumConnectionInformation.RouterConnected, routed.ResultingSocket.ConnectionInformationEnumValue)
            ' The host's answer finds its way back by the viewer's clientID.
            Dim init = Await New clsInitRequest(routed.ResultingSocket, clsCacheBase.WebsocketMessageType.REQUESTVIEWERINIT, CancellationToken.None).SendAndWaitForInitRequestAsync()
            Assert.True(init.WasSuccessful)
            routed.ResultingSocket.ManuallyClose()
        End Using
    End Function

    <Fact>
    Public Async Function WrongPasswordTimeoutAndCancelGiveTheirReason() As Task
        Using servers As New HostStandInServers()
            Dim wrong = Await servers.NewLogin().TryLoginAsync("127.0.0.1", False, "alice", "wrong")
            Assert.False(wrong.WasSuccessful)
            Assert.Equal(UnsuccessfulHostRequestReason.CouldNotLogin, wrong.UnsuccessfulReason)
            Assert.Equal(UnsuccessfulHostRequestReason.Unknown, wrong.UnsuccessfulDetailReason)
        End Using

        ' A websocket server that never answers the login.
        Dim silentPort = HostStandInServers.FreePort()
        Using silent As New WebServer(New SilentServiceFactory(), New WebSocketLogger())
            silent.Listen(IPAddress.Loopback, silentPort)
            ' Router port 0, the silent server as host port, and a 500 ms timeout: the connection
            ' opens but no answer comes, so the detail reason is Timeout.
            Dim timedOut = Await New clsHostLogin("127.0.0.1", 0, silentPort, False, 500).TryLoginAsync("127.0.0.1", False, "alice", "pw-alice")
            Assert.Equal(UnsuccessfulHostRequestReason.CouldNotLogin, timedOut.UnsuccessfulReason)
            Assert.Equal(UnsuccessfulHostRequestReason.Timeout, timedOut.UnsuccessfulDetailReason)

            ' The token fires after 500 ms, long before the 20000 ms login timeout, so the detail
            ' reason is Cancelled rather than Timeout.
            Using cancellation As New CancellationTokenSource(500)
                Dim options As New clsHostLoginOptions()
                options.SetCancellationToken(cancellation.Token)
                Dim cancelled = Await New clsHostLogin("127.0.0.1", 0, silentPort, False, 20000).TryLoginAsync("127.0.0.1", False, "alice", "pw-alice", options)
                Assert.Equal(UnsuccessfulHostRequestReason.CouldNotLogin, cancelled.UnsuccessfulReason)
                Assert.Equal(UnsuccessfulHostRequestReason.Cancelled, cancelled.UnsuccessfulDetailReason)
            End Using
        End Using

        ' FreePort releases its port before returning, so nothing listens there and the socket
        ' itself cannot connect.
        Dim noHost = Await New clsHostLogin("127.0.0.1", 0, HostStandInServers.FreePort(), False, 500).TryLoginAsync("127.0.0.1", False, "alice", "pw-alice")
        Assert.Equal(UnsuccessfulHostRequestReason.CouldNotConnectSocket, noHost.UnsuccessfulReason)
    End Function

    ''' <summary>
    ''' Unlike HostServiceFactory, this factory checks neither path nor connection type.
    ''' </summary>
    Private Class SilentServiceFactory
        Implements IServiceFactory

        Public Function CreateInstance(connectionDetails As ConnectionDetails) As IService Implements IServiceFactory.CreateInstance
            Return New WebSocketService(connectionDetails, New WebSocketLogger())
        End Function
    End Class

End Class
