Imports System.Net
Imports System.Net.Sockets
Imports SiMon_Classes
Imports SiMonHost
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports WebSockets.Server

' The login timeouts are short; tests running side by side would starve the socket threads.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the host stand-in and, for the router path, the router (the library's WebServer with the
''' real ServiceFactory) on free loopback ports; each use takes a network of its own, because the
''' router's connection list is shared by the process. Dispose stops them.
''' </summary>
Friend NotInheritable Class HostStandInServers
    Implements IDisposable

    Public ReadOnly HostPort As Integer = FreePort()
    Public ReadOnly RouterPort As Integer = FreePort()
    Public ReadOnly Network As String = "net" & Guid.NewGuid().ToString("N")
    Public ReadOnly Host As HostStandIn
    Private ReadOnly _Router As WebServer

    Public Sub New(Optional withRouter As Boolean = False)
        Dim settings As New HostSettings With {.Port = HostPort, .RouterUrl = "127.0.0.1", .RouterPort = RouterPort, .Network = Network}
        settings.Users.Add(New HostUser With {.Username = "alice", .Password = "pw-alice", .StartupSchema = "Main", .XamlTag = "tagA"})
        settings.DataKonfigs.Add(New clsDataKonfig With {.sName = "@OnStartUp", .valuetyp = clsDataKonfig.DataKonfigTyp._Integer})
        settings.DataKonfigs.Add(New clsDataKonfig With {.sName = "Temperature", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric})
        settings.DataKonfigs.Add(New clsDataKonfig With {.sName = "Message", .valuetyp = clsDataKonfig.DataKonfigTyp._String})
        settings.Images.Add(New clsBilder With {.ID = 7, .Orgname = "logo.png", .Binary = {1, 2, 3}})
        Host = New HostStandIn(settings)
        Host.Start()
        If withRouter Then
            _Router = New WebServer(New ServiceFactory(IO.Path.GetTempPath(), New WebSocketLogger()), New WebSocketLogger())
            _Router.Listen(IPAddress.Loopback, RouterPort)
            Assert.True(Host.RegisterAtRouterAsync().GetAwaiter().GetResult())
        End If
    End Sub

    Public Function NewLogin(Optional timeoutInMs As Integer = 5000) As clsHostLogin
        Return New clsHostLogin("127.0.0.1", RouterPort, HostPort, False, timeoutInMs)
    End Function

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Public Shared Sub WaitUntil(condition As Func(Of Boolean))
        Dim watch = Stopwatch.StartNew()
        While Not condition()
            Assert.True(watch.ElapsedMilliseconds < 5000, "condition not met in time")
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
        _Router?.Dispose()
    End Sub

End Class
