' Opens a host-side remote websocket connection to a router and waits until it is usable, times
' out or is cancelled. The public TryConnect resets the shared state and applies the token and
' timeout. The private TryConnect then attaches the timer and connection-state handlers, starts
' the timer, starts the connection and blocks on the reset event. Either handler sets the event
' under the shared semaphore, and EvaluateConnectionResult turns the flags into a result. A failed
' socket is closed; a usable one is handed to the caller inside the result.
Imports WebSockets.Client
Imports SiMon_Classes
Imports WebSockets.Common

Public Class clsRouterLogin
    Inherits RequestHandlerBase
    Implements IRouterLogin

#Region "Properties"

    Private ReadOnly _URL As String
    Private ReadOnly _Port As Integer
    Private ReadOnly _Network As String
    Private ReadOnly _Channel As String

#End Region

#Region "ctor"

    Public Sub New(url As String, port As Integer, channel As String, network As String, Optional timeoutInterval As Integer = 10000, Optional sendMessages As Boolean = False, Optional loggingSystem As String = "RouterLogin")
        MyBase.New(timeoutInterval, sendMessages, loggingSystem)
        _URL = url
        _Port = port
        _Network = network
        _Channel = channel
    End Sub

#End Region

#Region "Functions"

    Private Function CreateRouterConnection() As IWebsocket
        Dim targetInitInfo As New clsWSInitInfo With {
                .isHost = True,
                .isRemoteConnection = True,
                .targetIP = Me._URL,
                .targetPort = Me._Port,
                .targetChannel = Me._Channel,
                .networkname = Me._Network
            }

        Return New clsWSClient(targetInitInfo)
    End Function

    Private Function TryConnect(socket As IWebsocket) As Boolean

        Try

            ' Both handlers are attached before InitConnection so an immediate state change or
            ' timeout is not missed; the Finally removes them so repeated calls do not stack
            ' handlers.
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler socket.ConnectionStateChanged, AddressOf Me.SocketConnectionStateChangedHandler
            SendMessage("Trying to connect, waiting for either timeout, cancellation or connection response")
            RestartTimer(_TimeoutTimer, _TimeoutInterval)
            socket.InitConnection()
            ' Blocks the calling thread; a cancelled token makes Wait throw
            ' OperationCanceledException, which the Catch logs before the result is evaluated.
            _ResetEvent.Wait(_CancellationToken)

        Catch ex As Exception
            LogError(ex)
        Finally
            _TimeoutTimer.Stop()
            RemoveHandler socket.ConnectionStateChanged, AddressOf Me.SocketConnectionStateChangedHandler
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
        End Try

        Return EvaluateConnectionResult()

    End Function

#End Region

#Region "Eventhandling"

    Private Sub SocketConnectionStateChangedHandler(sender As Object, isConnected As Boolean)

        Try
            _RequestSemaphore.Wait()
            If _TimeoutHasHappened Then
                'Timeout
                Exit Sub
            End If
            If Not TypeOf sender Is IWebsocket Then Exit Sub
            Dim websocket As IWebsocket = DirectCast(sender, IWebsocket)
            ' Disconnect or not-yet-usable notifications are ignored, so the wait continues until
            ' a usable connection, the timeout or cancellation.
            If isConnected AndAlso websocket.ConnectionUsable Then
                _TimeoutTimer?.Stop()
                _WebsocketAnswerWasReceived = True
                _ResetEvent.Set()
            End If
        Finally
            _RequestSemaphore.Release()
        End Try

    End Sub

#End Region

#Region "Methods"

    Private Function EvaluateConnectionResult() As Boolean
        ' These checks run in this order, so a cancellation is reported as Cancelled even if the
        ' timeout flag was also set.
        If WasOperationCancelled() Then
            SendMessage("Cancelled")
            Return False
        ElseIf _TimeoutHasHappened Then
            SendMessage("Timeout")
            Return False
        ElseIf Not _WebsocketAnswerWasReceived Then
            SendMessage("No answer received")
            Return False
        Else
            SendMessage("Connection response received")
            Return True
        End If
    End Function

#End Region

    Public Async Function TryConnect(Optional token As System.Threading.CancellationToken = Nothing, Optional timeoutInterval As Integer = Integer.MinValue) As Task(Of clsRouterLoginResultArgs) Implements IRouterLogin.TryConnect
        Dim clientSocket As IWebsocket = Me.CreateRouterConnection()
        If clientSocket Is Nothing Then Return New clsRouterLoginResultArgs(False, Nothing)

        Me.ResetStatusVariables()
        SetCancellationToken(token)
        ' Only a positive override replaces the stored interval, and it stays in place for later
        ' calls; e.g. 5000 sets 5 s, while 0 or the default keeps the constructor value (10000
        ' unless given).
        If timeoutInterval <> Integer.MinValue AndAlso timeoutInterval > 0 Then Me._TimeoutInterval = timeoutInterval
        If Not TryConnect(clientSocket) Then
            clientSocket.ManuallyClose()
            Return New clsRouterLoginResultArgs(False, Nothing)
        End If
        ' Clears the flags and the token so the instance is ready for another attempt.
        Me.ResetStatusVariables()
        ' All waiting happened synchronously above; this await completes immediately.
        Await Task.CompletedTask
        Return New clsRouterLoginResultArgs(clientSocket IsNot Nothing, clientSocket)
    End Function
End Class
