' Logs a user in to a host over a websocket in two phases: a client socket is built, connected
' under a blocking wait, and only then handed to a separate login object that sends the
' credentials. The hostname and IP overloads build the client through GetConnection, either aimed
' straight at the host or at a router that relays to the named network, then pass it to the socket
' overloads. TryConnect and SendAndWaitForHostInfoRequest share inherited state with the event
' handlers: a timeout timer, a reset event, a cancellation token, a semaphore and flags that the
' handlers set and EvaluateConnectionResult reads. The async overloads run the blocking calls on
' the thread pool.
Imports System.ComponentModel
Imports System.Net
Imports System.Security
Imports System.Threading
Imports Newtonsoft.Json.Linq

Imports SiMon_Classes
Imports SiMon_Classes.RequestResultTypes.LoginResult
Imports WebSockets

''' <summary>
''' Each login resets the inherited status flags before it starts, so one instance can serve
''' successive logins. Because the timer, reset event and flags are shared, calls on the same
''' instance must not overlap.
''' </summary>
Public Class clsHostLogin
    Inherits RequestHandlerBase
    Implements IHostLogin

    ''' <summary>
    ''' Router address and port are read only when a connection is remote. _HostPort is the direct
    ''' port for hostname and IP logins.
    ''' </summary>
    ReadOnly _RouterURL As String
    ReadOnly _RouterPort As Integer
    ReadOnly _HostPort As Integer

    ''' <summary>
    ''' The timeout is in milliseconds (default 20_000, so 20 seconds) and bounds each blocking
    ''' wait. sendMessages and the logging name are passed on to the base class.
    ''' </summary>
    Public Sub New(routerURL As String, routerPort As Integer, hostPort As Integer, Optional sendMessages As Boolean = False,
                   Optional timeoutInterval As Integer = 20_000, Optional loggingSystem As String = "SiMonHostLogin")
        MyBase.New(timeoutInterval, sendMessages, loggingSystem)
        _RouterURL = routerURL
        _RouterPort = routerPort
        _HostPort = hostPort
    End Sub


    ''' <summary>
    ''' SecureString counterpart of the string-password overload below. Both build the client the
    ''' same way and differ only in which socket overload receives the password.
    ''' </summary>
    Public Function TryLogin(hostname As String,
                                    isRemote As Boolean,
                                    username As String,
                                    password As SecureString,
                                    Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs _
        Implements IHostLogin.TryLogin

        ' The client is only built here; connecting happens inside the socket overload.
        Dim socket As IWebSocket = GetConnection(isRemote, hostname, _HostPort, options)
        If socket Is Nothing Then Return Nothing
        Return TryLogin(socket, username, password, options)
    End Function

    ''' <summary>
    ''' Try to login to a remote host
    ''' </summary>
    ''' <param name="hostname">Hostname</param>
    ''' <param name="isRemote">Determines if the destination is on the local network or somewhere else.</param>
    ''' <param name="username">User to login to</param>
    ''' <param name="password">Entered password of the user</param>
    ''' <param name="options">Optional options for the connection</param>
    ''' <returns>LoginResultarguments</returns>
    Public Function TryLogin(hostname As String,
                                    isRemote As Boolean,
                                    username As String,
                                    password As String,
                                    Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs _
        Implements IHostLogin.TryLogin

        Dim socket As IWebSocket = GetConnection(isRemote, hostname, _HostPort, options)
        If socket Is Nothing Then Return Nothing

        Return TryLogin(socket, username, password, options)
    End Function

    Public Function TryLogin(ip As IPAddress,
                                    username As String,
                                    password As SecureString,
                                    Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs _
        Implements IHostLogin.TryLogin

        ' An IP address is always treated as a local target. It is dialled directly on _HostPort
        ' and never through the router, whatever ForceRouter says.
        Dim socket As IWebSocket = GetConnection(False, ip.ToString(), _HostPort, options)
        If socket Is Nothing Then Return Nothing
        Return TryLogin(socket, username, password, options)
    End Function

    Public Function TryLogin(ip As IPAddress, username As String, password As String,
                                    Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs _
        Implements IHostLogin.TryLogin

        Dim socket As IWebSocket = GetConnection(False, ip.ToString(), _HostPort, options)
        If socket Is Nothing Then Return Nothing
        Return TryLogin(socket, username, password, options)
    End Function

    Public Function TryLogin(socket As IWebSocket,
                                    username As String,
                                    password As SecureString,
                                    Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs _
        Implements IHostLogin.TryLogin

        ' A null socket is reported as a result object rather than Nothing, with Unknown in the
        ' second reason slot.
        If socket Is Nothing Then _
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull,
                                                     UnsuccessfulHostRequestReason.Unknown)
        ' Reset variables
        ResetStatusVariables()

        ' ReInit
        SetCancellationToken(options)

        ' Try to connect socket
        If Not TryConnect(socket) Then
            ' The socket is closed before the failure reason is chosen, so it is not left open
            ' after a failed attempt.
            socket.ManuallyClose()
            ' Cancellation is checked first, so a cancelled attempt is reported as Cancelled even
            ' though the connect also failed. Every other failure, timeout included, becomes
            ' CouldNotConnectSocket.
            If WasOperationCancelled() Then _
                Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled,
                                                         UnsuccessfulHostRequestReason.Unknown)

            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotConnectSocket,
                                                     UnsuccessfulHostRequestReason.Unknown)
        End If

        ' Try to login now
        ResetStatusVariables()
        ' Status flags were cleared again just before this, so the connect phase's answer flag
        ' does not carry over. The login object gets the same socket, timeout and options, and
        ' does its own send and wait.
        Dim login = New clsLogin(socket, _TimeoutInterval, _SendMessages, "SiMonLogin", options)
        ' The login result comes straight from clsLogin; this class adds nothing to it.
        Return login.SendAndWaitForLoginRequest(socket, username, password)
    End Function

    ''' <summary>
    ''' Try to login to this host - Websocket must be initialized but not yet connected
    ''' </summary>
    ''' <param name="socket">Websocket</param>
    ''' <param name="username">User to login to</param>
    ''' <param name="password">Entered password of the user</param>
    ''' <returns>LoginResultarguments</returns>
    Public Function TryLogin(
        socket As IWebSocket,
        username As String,
        password As String,
        Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin

        ' Same steps as the SecureString overload above: null check, reset and token setup,
        ' connect, then a fresh clsLogin for the credentials.
        If socket Is Nothing Then _
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull,
                                             UnsuccessfulHostRequestReason.Unknown)
        ' Reset variables
        ResetStatusVariables()

        ' ReInit
        SetCancellationToken(options)

        ' Try to connect socket
        If Not TryConnect(socket) Then
            socket.ManuallyClose()
            If WasOperationCancelled() Then _
                Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled,
                                                 UnsuccessfulHostRequestReason.Unknown)

            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotConnectSocket,
                                             UnsuccessfulHostRequestReason.Unknown)
        End If

        ' Try to login now
        ResetStatusVariables()
        Dim login = New clsLogin(socket, _TimeoutInterval, _SendMessages, "SiMonLogin", options)
        Return login.SendAndWaitForLoginRequest(socket, username, password)
    End Function


#Region "Init socket"

    ''' <summary>
    ''' Builds the client but does not connect it. The remote branch targets the router and passes
    ''' hostname as the network name, so hostport is ignored there. Example: isRemote False,
    ''' hostname "host1", hostport 8080 logs "Init connection: [remote: False], [hostname: host1],
    ''' [port: 8080]" and targets host1:8080.
    ''' </summary>
    Private Function GetConnection(
        isRemote As Boolean,
        hostname As String,
        Optional hostport As Integer = 80,
        Optional options As clsHostLoginOptions = Nothing) As IWebSocket

        ' ForceRouter falls back to False when no options are given, and it only reaches the
        ' remote branch.
        Dim forceRouter As Boolean = False
        If options IsNot Nothing Then
            forceRouter = options.ForceRouter
        End If

        Dim endpointInfo As clsWSInitInfo
        Dim msg = String.Format("Init connection: [remote: {0}]{1}, [hostname: {2}], [port: {3}]",
                                isRemote,
                                If(isRemote,
                                   ", [router-url: " & _RouterURL &
                                   "], [router-port: " & _RouterPort &
                                   "], [force-router: " & forceRouter & "]",
                                   ""),
                                hostname,
                                hostport)
        Trace.TraceWarning(msg)
        SendMessage(msg)

        If isRemote Then
            endpointInfo = New clsWSInitInfo With {
                .isHost = False,
                .isRemoteConnection = True,
                .targetIP = _RouterURL,
                .targetPort = _RouterPort,
                .targetChannel = "router",
                .networkname = hostname,
                .forceRouterConnection = forceRouter}

        Else
            endpointInfo = New clsWSInitInfo With {
                .isHost = False,
                .isRemoteConnection = False,
                .targetIP = hostname,
                .targetPort = hostport
            }
        End If

        Return New clsWSClient(endpointInfo)
    End Function

    ''' <summary>
    ''' Both handlers are attached and the timer is restarted before InitConnection. That way a
    ''' timeout or a state change raised during InitConnection still reaches this wait. The outcome
    ''' is read afterwards from the flags, not from the wait itself.
    ''' </summary>
    Private Function TryConnect(socket As IWebSocket) As Boolean
        Try
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler socket.ConnectionStateChanged, AddressOf SocketConnectionStateChangedHandler

            Dim msg =
                    $"Trying to connect, waiting for either timeout ({_TimeoutInterval}ms), cancellation or connection response"
            SendMessage(msg)
            Trace.TraceWarning(msg)

            RestartTimer(_TimeoutTimer, _TimeoutInterval)

            socket.InitConnection()

            ' Endlosschleife - es wird nur hier rausgesprungen wenn resetEventSlim.Set aufgerufen wird.
            ' Das kann entweder durch Timer oder aber durch den PropertyChanged Event von Websocket aufgerufen werden
            _ResetEvent.Wait(_CancellationToken)

        Catch ex As Exception
            ' Any exception from InitConnection or the wait is only logged. The result still comes
            ' from the flags evaluated after the Finally.
            LogError(ex)
        Finally
            ' Stop timer in any case
            _TimeoutTimer.Stop()

            ' Handlers are detached so that repeated calls on the same instance do not stack a
            ' second subscription. This also stops a late event from setting the reset event
            ' during a later call.
            RemoveHandler socket.ConnectionStateChanged, AddressOf SocketConnectionStateChangedHandler
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
        End Try

        Return EvaluateConnectionResult()
    End Function


#End Region

#Region "Send and receive messages"

    ''' <summary>
    ''' Same wait pattern as TryConnect, but it listens for incoming text instead of connection
    ''' state. The request is sent after the timer starts, and the returned callback id is kept in
    ''' _CurrentCallback.
    ''' </summary>
    Private Function SendAndWaitForHostInfoRequest(socket As IWebSocket, hostname As String) As Boolean
        Try
            SendMessage("Trying to fetch host information, waiting for either timeout or connection response")

            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler socket.TextReceived, AddressOf WebsocketReceivedHandler

            RestartTimer(_TimeoutTimer, _TimeoutInterval)

            ' Send request here
            _CurrentCallback = SendHostInfoRequest(socket, hostname)

            ' Endlosschleife - es wird nur hier rausgesprungen wenn resetEventSlim.Set aufgerufen wird.
            ' Das kann entweder durch Timer oder aber durch den PropertyChanged Event von Websocket aufgerufen werden
            _ResetEvent.Wait(_CancellationToken)

        Catch ex As Exception
            LogError(ex)
        Finally
            ' Stop timer in any case
            _TimeoutTimer.Stop()

            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try

        Return EvaluateConnectionResult()
    End Function

    ''' <summary>
    ''' The request carries the action name, the target hostname and a fresh GUID as its callback
    ''' id. The id is returned so a reply can be matched to this request. Nothing is returned if
    ''' building or sending throws.
    ''' </summary>
    Private Function SendHostInfoRequest(socket As IWebSocket, hostname As String) As String
        Try
            Dim request_message = New JObject()

            Dim callback = Guid.NewGuid().ToString()

            request_message = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(
                socket.GetActiveClient().WebSocketServiceID,
                "gethostendpointinformation",
                hostname,
                callback,
                "d",
                Nothing,
                socket.GetWSBase(),
                False,
                False)

            ' The active client's service id and the socket's base are read from the same socket
            ' that sends the request.
            socket.SendWebSocket(request_message)

            Return callback
        Catch ex As Exception
            LogError(ex)
        End Try

        Return Nothing
    End Function

#End Region

#Region "Receive Event handling"

    ''' <summary>
    ''' Alternative trigger keyed on property changes. Only a "ConnectionUsable" notification
    ''' (matched case-insensitively) while the socket reports usable ends the wait.
    ''' </summary>
    Private Sub SocketPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        Try
            ' The semaphore serializes this handler with other holders, so the timeout check and
            ' setting the answer flag happen as one step. The early Return paths still release it
            ' in Finally.
            _RequestSemaphore.Wait()

            ' Once a timeout is recorded, a late usable signal is ignored, so
            ' EvaluateConnectionResult still reports Timeout.
            If _TimeoutHasHappened Then Return

            If Not TypeOf sender Is IWebSocket Then Return
            Dim socket = CType(sender, IWebSocket)

            If socket IsNot Nothing Then

                If String.Equals(e.PropertyName, "ConnectionUsable", StringComparison.InvariantCultureIgnoreCase) _
                   AndAlso socket.ConnectionUsable Then

                    ' Stop timer immediatly
                    _TimeoutTimer?.Stop()

                    ' Remember the state
                    _WebsocketAnswerWasReceived = True

                    _ResetEvent.Set()

                End If

            End If
        Finally
            _RequestSemaphore.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Ends the connect wait only when the socket reports it is both connected and usable. A
    ''' disconnect, or a connected-but-unusable event, leaves the wait running until timeout or
    ''' cancellation.
    ''' </summary>
    Private Sub SocketConnectionStateChangedHandler(sender As Object, isConnected As Boolean)
        Try
            ' Same semaphore discipline as the property handler. The timeout check and the flag
            ' update cannot interleave with other holders.
            _RequestSemaphore.Wait()

            If _TimeoutHasHappened Then Return

            If Not TypeOf sender Is IWebSocket Then Return
            Dim socket = CType(sender, IWebSocket)

            If socket IsNot Nothing Then

                If isConnected AndAlso socket.ConnectionUsable Then

                    ' Stop timer immediatly
                    _TimeoutTimer?.Stop()

                    ' Remember the state
                    _WebsocketAnswerWasReceived = True

                    ' The answer flag is set before the event, so the waiting thread sees it when
                    ' it resumes into EvaluateConnectionResult.
                    _ResetEvent.Set()

                End If

            End If
        Finally
            _RequestSemaphore.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Parses each incoming text frame as a JSON object and reads its "m" member. The value is
    ''' lowercased so the action name compares case-insensitively.
    ''' </summary>
    Private Sub WebsocketReceivedHandler(sender As Object, e As WebSockets.Events.TextFrameEventArgs)

        Dim jDict As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(e.Text)

        Dim j_act = jDict.GetValue("m")

        Dim act = j_act.ToString().ToLower()

    End Sub

#End Region
    ''' <summary>
    ''' Adds no state of its own; every flag used here lives in the base class.
    ''' </summary>
    Protected Overrides Sub ResetStatusVariables()
        MyBase.ResetStatusVariables()

    End Sub

    ''' <summary>
    ''' Checks run in a fixed priority: cancellation, then timeout, then missing answer. For
    ''' example, a timer firing after the token was cancelled still yields "Cancelled". Only when
    ''' none of the three apply is the result True.
    ''' </summary>
    Private Function EvaluateConnectionResult() As Boolean
        If WasOperationCancelled() Then
            SendMessage("Cancelled")
            Return False
        End If
        If _TimeoutHasHappened Then
            SendMessage("Timeout")
            Return False
        End If
        If Not _WebsocketAnswerWasReceived Then
            SendMessage("No answer received")
            Return False
        End If

        SendMessage("Connection response received")
        Return True
    End Function

#Region "Async"

    ''' <summary>
    ''' Maps a stored profile onto the hostname overloads. HostIdentifier becomes the hostname, a
    ''' Remote profile type selects the router path, and LoginName is the user.
    ''' </summary>
    Public Async Function TryLoginAsync(profile As clsUserProfile,
                                        password As String,
                                        Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        Return Await TryLoginAsync(profile.HostIdentifier,
                                   profile.ProfileType = UserProfileType.Remote,
                                   profile.LoginName,
                                   password,
                                   options)
    End Function

    ''' <summary>
    ''' SecureString version of the profile mapping above, with the same field-to-argument mapping.
    ''' </summary>
    Public Async Function TryLoginAsync(profile As clsUserProfile,
                                        password As SecureString,
                                        Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        Return Await TryLoginAsync(profile.HostIdentifier,
                                   profile.ProfileType = UserProfileType.Remote,
                                   profile.LoginName,
                                   password,
                                   options)
    End Function

    Public Async Function TryLoginAsync(hostname As String,
                                        isRemote As Boolean,
                                        username As String,
                                        password As SecureString,
                                        Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        ' Task.Run moves the blocking connect and login waits, each bounded by the timeout, onto
        ' the thread pool. ConfigureAwait(False) resumes without the caller's context.
        Return Await Task.Run(Function() TryLogin(hostname, isRemote, username, password, options)).ConfigureAwait(False)
    End Function

    Public Async Function TryLoginAsync(hostname As String,
                                        isRemote As Boolean,
                                        username As String,
                                        password As String,
                                        Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        ' String-password twin of the overload above, run the same way on the thread pool.
        Return Await Task.Run(Function() TryLogin(hostname, isRemote, username, password, options)).ConfigureAwait(False)
    End Function

#End Region

End Class
