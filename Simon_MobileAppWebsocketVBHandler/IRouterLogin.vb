' Contract for an awaitable router login with optional cancellation token and timeout override.
Imports SiMon_Classes
Imports WebSockets.Client

Public Interface IRouterLogin

    Function TryConnect(Optional token As System.Threading.CancellationToken = Nothing, Optional timeoutInterval As Integer = Integer.MinValue) As Task(Of clsRouterLoginResultArgs)

End Interface
