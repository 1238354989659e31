' Sends a user login request over a websocket and blocks until the matching reply, a timeout or
' cancellation ends the wait, then turns the outcome into a result object. Each synchronous
' overload checks the socket and cancellation, attaches the timer and text handlers, starts the
' timer, sends the request while remembering its callback id, and waits on the inherited reset
' event. The receive handler matches replies by that id under a semaphore, records the outcome in
' fields and sets the event. EvaluateResults then reads those fields. The async overloads run the
' same blocking path on a thread pool task.
Imports System.Threading
Imports System.Security
Imports Newtonsoft.Json.Linq
Imports WebSockets.Events
Imports Newtonsoft.Json
Imports CryptoLib

Public Class clsLogin
    Inherits RequestHandlerBase
    Implements ILogin

    ''' <summary>
    ''' Used by the overloads that take no socket argument. It may be Nothing, in which case those
    ''' overloads return SocketWasNull.
    ''' </summary>
    Private ReadOnly _Socket As IWebsocket
    ''' <summary>
    ''' Set only by WebsocketReceivedHandler and cleared again in ResetStatusVariables. It is read
    ''' by EvaluateResults.
    ''' </summary>
    Private _LoginWasSuccessful As Boolean
    ''' <summary>
    ''' Taken from the second pipe-separated part of a successful reply.
    ''' </summary>
    Private _StartupSchema As String
    ''' <summary>
    ''' Taken from the third pipe-separated part of a successful reply.
    ''' </summary>
    Private _UserXamlTag As String
    ''' <summary>
    ''' Every argument is optional. The timeout, message and logging settings go to the base class,
    ''' and options is passed on to set the cancellation token.
    ''' </summary>
    Sub New(Optional socket As IWebsocket = Nothing,
            Optional timeoutInterval As Integer = 10000,
            Optional sendMessages As Boolean = False,
            Optional loggingSystem As String = "SiMonLogin",
            Optional options As clsHostLoginOptions = Nothing)
        MyBase.New(timeoutInterval, sendMessages, loggingSystem)
        _Socket = socket
        SetCancellationToken(options)
    End Sub

    Public Function SendAndWaitForLoginRequest(username As String, password As SecureString) _
        As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        Return SendAndWaitForLoginRequest(_Socket, username, password)
    End Function

    Public Function SendAndWaitForLoginRequest(username As String, password As String) _
        As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        Return SendAndWaitForLoginRequest(_Socket, username, password)
    End Function


    Public Function SendAndWaitForLoginRequest(
        socket As IWebsocket,
        username As String,
        password As SecureString) _
        As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        ' Both a null socket and an unusable connection return before any handler is attached. The
        ' Finally block below therefore never removes handlers from a Nothing socket. Both cases
        ' report SocketWasNull.
        If socket Is Nothing OrElse Not socket.ConnectionUsable Then Return New _
            clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)
        If WasOperationCancelled() Then Return New _
            clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
        Try
            SendMessage("Trying to login, waiting for either timeout, cancellation or connection response")
            ' The handlers are attached and the timer is started before the request is sent, so
            ' the timeout also covers the send itself.
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
            RestartTimer()
            _CurrentCallback = SendLoginRequest(socket, username, password)
            ' Blocks until a handler sets the event or the token is cancelled. Cancellation throws
            ' OperationCanceledException, which the Catch only logs. The Finally then stops the
            ' timer and detaches both handlers on every path.
            _ResetEvent.Wait(_CancellationToken)
        Catch ex As Exception
            LogError(ex)
        Finally
            _TimeoutTimer.Stop()
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try

        Return EvaluateResults(socket)
    End Function

    Public Function SendAndWaitForLoginRequest(
        socket As IWebsocket,
        username As String,
        password As String) _
        As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        If socket Is Nothing OrElse Not socket.ConnectionUsable Then Return New _
            clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)
        If WasOperationCancelled() Then Return New _
            clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
        Try
            SendMessage("Trying to login, waiting for either timeout, cancellation or connection response")
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
            ' Same flow as the SecureString overload, except the timer and interval are passed to
            ' RestartTimer explicitly.
            RestartTimer(_TimeoutTimer, _TimeoutInterval)
            _CurrentCallback = SendLoginRequest(socket, username, password)
            _ResetEvent.Wait(_CancellationToken)
        Catch ex As Exception
            LogError(ex)
        Finally
            _TimeoutTimer.Stop()
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try

        Return EvaluateResults(socket)
    End Function

    ''' <summary>
    ''' The checks are ordered: cancellation first, then timeout, then a missing answer, then the
    ''' success flag. For example, a "false" reply marks the answer as received but not successful,
    ''' which gives CouldNotLogin with Unknown.
    ''' </summary>
    Private Function EvaluateResults(socket As IWebsocket) As clsHostLoginResultArgs
        If WasOperationCancelled() Then
            SendMessage("Cancelled")
            Return New _
             clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin,
                                    UnsuccessfulHostRequestReason.Cancelled)
        ElseIf _TimeoutHasHappened Then
            SendMessage("Timeout")
            Return New _
             clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin,
                                    UnsuccessfulHostRequestReason.Timeout)
        ElseIf Not _WebsocketAnswerWasReceived Then
            SendMessage("No answer received")
            Return New _
             clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin,
                                    UnsuccessfulHostRequestReason.NoPayload)
        Else
            If _LoginWasSuccessful Then
                SendMessage("Login successful")
                ' The success result carries the socket passed to the call, not the one
                ' given to the constructor.
                Return New clsHostLoginResultArgs(socket, _StartupSchema, _UserXamlTag)
            Else
                Return New _
               clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin,
                                      UnsuccessfulHostRequestReason.Unknown)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a new GUID string as the callback id, or Nothing if building or sending the request
    ''' throws. With a Nothing id no reply can match, so the wait ends only by timeout or
    ''' cancellation.
    ''' </summary>
    Private Function SendLoginRequest(
        socket As IWebsocket,
        username As String,
        password As SecureString) As String
        Try
            Dim loginObject As New JObject
            Dim callback_id As String = Guid.NewGuid.ToString
            ' The SecureString is converted to a plain string here, because the request carries
            ' the password as an ordinary JSON value under the key "passwort".
            Dim values As New Dictionary(Of String, String) From {{"username", username},
                                                                   {"passwort", SecureStrings.ConvertToUnsecureString(password)}}

            loginObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(
                       socket.GetActiveClient.WebSocketServiceID,
                       "userlogin",
                       "",
                       callback_id,
                       "value",
                       values,
                       socket.GetWSBase,
                       False,
                       False)
            socket.SendWebSocket(loginObject)
            Return callback_id
        Catch ex As Exception
            LogError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same as the SecureString overload, but the password is placed in the request exactly as
    ''' given.
    ''' </summary>
    Private Function SendLoginRequest(
        socket As IWebsocket,
        username As String,
        password As String) As String
        Try
            Dim loginObject As New JObject
            Dim callback_id As String = Guid.NewGuid.ToString
            Dim values As New Dictionary(Of String, String) From {{"username", username},
                                                                   {"passwort", password}}

            loginObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(
                       socket.GetActiveClient.WebSocketServiceID,
                       "userlogin",
                       "",
                       callback_id,
                       "value",
                       values,
                       socket.GetWSBase,
                       False,
                       False)
            socket.SendWebSocket(loginObject)
            Return callback_id
        Catch ex As Exception
            LogError(ex)
        End Try
        Return Nothing
    End Function

    Private Sub WebsocketReceivedHandler(sender As Object, e As TextFrameEventArgs)
        If WasOperationCancelled() Then Exit Sub
        ' Each incoming text frame is parsed as a JSON object. Frames without an "m" value, or
        ' whose "m" is not "userlogin" in any casing, are ignored.
        Dim loginObject As JObject = CType(JsonConvert.DeserializeObject(e.Text), JObject)
        Dim messageResponse As JToken = loginObject.GetValue("m")
        If messageResponse Is Nothing Then Exit Sub
        Dim callbackTokenObject As JToken = loginObject.GetValue("c_id")
        Select Case messageResponse.ToString.ToLower
            Case "userlogin"
                Try
                    ' Serializes handler runs that use the shared request state. The Finally
                    ' releases the semaphore on every Exit Sub path as well.
                    _RequestSemaphore.Wait()
                    ' Only the reply carrying the callback id of the current request is handled,
                    ' compared without regard to case. Replies to other requests are dropped.
                    If Not String.Equals(_CurrentCallback, callbackTokenObject.ToString,
                                    StringComparison.InvariantCultureIgnoreCase) Then Exit Sub
                    ' A reply that arrives after the timeout is ignored, so the result stays
                    ' Timeout.
                    If _TimeoutHasHappened Then Exit Sub
                    _TimeoutTimer.Stop()
                    Dim answer As String = loginObject.GetValue("d").ToString
                    ' Success is recognized by the reply containing exactly two pipe characters.
                    ' Example: "ok|Main|TagA" has length 12 and length 10 without pipes, a
                    ' difference of 2. It splits into three parts, so the schema is "Main" and the
                    ' tag is "TagA".
                    If answer.Length - answer.Replace("|", "").Length = 2 Then
                        _LoginWasSuccessful = True
                        _WebsocketAnswerWasReceived = True
                        Dim splitString As String() = answer.Split(CChar("|"))
                        If splitString.Length >= 2 Then
                            _StartupSchema = splitString(1)
                            If splitString.Length > 2 Then
                                _UserXamlTag = splitString(2)
                            End If
                        End If
                        _ResetEvent.Set()
                    Else
                        ' Only the literal "false", in any casing, counts as a refusal. Any other
                        ' answer leaves the flags unchanged and the event unset, so the wait
                        ' continues until timeout or cancellation.
                        If String.Equals("false", answer,
                                             StringComparison.InvariantCultureIgnoreCase) Then
                            _LoginWasSuccessful = False
                            _WebsocketAnswerWasReceived = True
                            _ResetEvent.Set()
                        End If
                    End If
                Finally
                    _RequestSemaphore.Release()
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Clears the login-specific results together with the base status flags, so values from an
    ''' earlier call cannot appear in a later result.
    ''' </summary>
    Protected Overrides Sub ResetStatusVariables()
        MyBase.ResetStatusVariables()
        _LoginWasSuccessful = False
        _StartupSchema = Nothing
        _UserXamlTag = Nothing
    End Sub
    ''' <summary>
    ''' The async wrappers run the blocking call on the thread pool so the caller's thread is not
    ''' held. ConfigureAwait(False) resumes without the captured context.
    ''' </summary>
    Public Async Function SendAndWaitForLoginRequestAsync(username As String, password As SecureString) As _
     Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(_Socket, username, password)). _
               ConfigureAwait(False)
    End Function

    Public Async Function SendAndWaitForLoginRequestAsync(username As String, password As String) As _
     Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(_Socket, username, password)). _
               ConfigureAwait(False)
    End Function


    Public Async Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, username As String, password As SecureString) As _
    Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(socket, username, password)). _
               ConfigureAwait(False)
    End Function

    Public Async Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, username As String, password As String) As _
    Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(socket, username, password)). _
               ConfigureAwait(False)
    End Function
End Class
