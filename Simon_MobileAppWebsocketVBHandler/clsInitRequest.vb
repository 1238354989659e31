' Sends one init request over a websocket and blocks until the matching reply arrives, a timer
' fires, or the token is cancelled. SendAndWaitForInitRequest clears shared flags, subscribes a
' timer handler and a text-received handler, sends the request and waits on a reset event. Each
' handler records its outcome under a shared lock and sets that event. The caller then turns the
' flags into a result object and unsubscribes both handlers. Status and errors go to the optional
' progress sink, and status also goes to the trace.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports SiMon_Logging
Imports WebSockets.Common
Imports WebSockets.Events


Public Class clsInitRequest
    Implements IInitRequest

#Region "Class attributes"

    Private ReadOnly _Socket As IWebsocket
    Private ReadOnly _RequestEnumValue As clsCacheBase.WebsocketMessageType
    ''' <summary>
    ''' Description of the request enum; it names the outgoing message and is compared, ignoring
    ''' case, with the reply's "m" field to recognise the answer.
    ''' </summary>
    Private ReadOnly _RequestString As String
    Private ReadOnly _Progress As IProgress(Of ProgressArgs)
    Private ReadOnly _AddTimestampToProgress As Boolean
    Private ReadOnly _Logger As ILogger
    Private ReadOnly _Token As CancellationToken
    ''' <summary>
    ''' Set by whichever handler decides the outcome first; the sending call blocks on it.
    ''' </summary>
    Private ReadOnly _ResetEvent As New ManualResetEventSlim()
    ''' <summary>
    ''' Guards the outcome flags so a reply and a timeout arriving together cannot both be recorded.
    ''' </summary>
    Private ReadOnly _RequestLock As Object = New Object()

    Private _TimeoutTimer As New Timers.Timer
    Private _TimeoutInterval As Integer

    Private _TimeoutHasHappened As Boolean
    Private _WebsocketAnswerWasReceived As Boolean
    Private _WebsocketAnswerItem As JObject
    Private _WebsocketAnswerText As String

#End Region 'Class attributes

#Region "Public members"

    Sub New(socket As IWebsocket, initRequest As clsCacheBase.WebsocketMessageType, token As CancellationToken, Optional progress As IProgress(Of ProgressArgs) = Nothing, Optional timeoutIntervalInMS As Integer = 10000)
        _Token = token
        _Socket = socket
        _RequestEnumValue = initRequest
        _RequestString = initRequest.GetEnumDescription
        _Progress = progress
        ' A non-positive timeout is treated as no practical limit: passing 0 sets the interval to
        ' Integer.MaxValue milliseconds.
        _TimeoutInterval = If(timeoutIntervalInMS <= 0, Integer.MaxValue, timeoutIntervalInMS)
        _Logger = New clsSimpleLogger("SiMonInitRequest", True, True)
    End Sub

    Public Function SendAndWaitForInitRequest() As clsInitRequestResultArgs
        Try
            SendMessage("Trying to send init request and waiting for answer")
            ResetStatusVariables()
            ' Handlers are attached and the timer started before sending, so a reply that arrives
            ' immediately is not missed.
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler _Socket.TextReceived, AddressOf WebsocketReceivedHandler
            RestartTimer(_TimeoutTimer, _TimeoutInterval)

            Dim version = 1
            Dim ParameterItem As New Dictionary(Of String, String) From {
                    {"version", version.ToString}
                }

            Dim jobj = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(_Socket.GetActiveClient.WebSocketServiceID,
                                                                                                  _RequestString, "", "", "value", ParameterItem,
                                                                                                  _Socket.GetWSBase, False, False)
            _Socket.SendWebSocket(jobj)
            SendMessage("Request sent, waiting for answer")

            ' Wait with the token throws OperationCanceledException on cancellation, which the
            ' filtered Catch below turns into a Cancelled result.
            _ResetEvent.Wait(_Token)

            SendMessage("Finished waiting")
            ' Cancellation is checked before the flags, so it wins even if a reply or timeout was
            ' also recorded.
            If _Token.IsCancellationRequested Then
                SendMessage("Cancelled")
                Return New clsInitRequestResultArgs(clsInitRequestResultArgs.UnsuccessfulInitRequestReason.Cancelled)
            ElseIf _TimeoutHasHappened Then
                SendMessage("Timeout")
                Return New clsInitRequestResultArgs(clsInitRequestResultArgs.UnsuccessfulInitRequestReason.Timeout)
            ElseIf Not _WebsocketAnswerWasReceived Then
                SendMessage("No answer received")
                Return New clsInitRequestResultArgs(clsInitRequestResultArgs.UnsuccessfulInitRequestReason.NoPayload)
            ElseIf _WebsocketAnswerItem IsNot Nothing Then
                SendMessage("Init successful")
                Return New clsInitRequestResultArgs(_WebsocketAnswerText, _WebsocketAnswerItem)
            End If
        Catch ex As OperationCanceledException When _Token.IsCancellationRequested
            SendMessage("Cancelled")
            Return New clsInitRequestResultArgs(clsInitRequestResultArgs.UnsuccessfulInitRequestReason.Cancelled)
        Catch ex As Exception
            LogError(ex)
        Finally
            ' Detaching both handlers means a later call on the same instance does not run them
            ' twice per event.
            _TimeoutTimer.Stop()
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler _Socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try

        ' Reached after a logged exception, or when none of the branches above returned.
        Return New clsInitRequestResultArgs(clsInitRequestResultArgs.UnsuccessfulInitRequestReason.Unknown)
    End Function


    Public Async Function SendAndWaitForInitRequestAsync() As Task(Of clsInitRequestResultArgs) Implements IInitRequest.SendAndWaitForInitRequestAsync
        ' The blocking wait runs on a pool thread; a token already cancelled before start leaves
        ' the task cancelled without anything being sent.
        Return Await Task.Run(Function() SendAndWaitForInitRequest(), _Token)
    End Function

#End Region 'Public members

#Region "Private methods"

    Private Sub TimeoutTimerElapsedHandler(sender As Object, e As Timers.ElapsedEventArgs)
        ' The unlocked check is a cheap early exit; it is repeated under the lock because a reply
        ' may have been recorded in between.
        If Not _WebsocketAnswerWasReceived Then
            SyncLock _RequestLock
                If _WebsocketAnswerWasReceived Then Exit Sub
                If _Token.IsCancellationRequested Then Exit Sub
                _TimeoutHasHappened = True
                _ResetEvent.Set()
                _TimeoutTimer?.Stop()
            End SyncLock
        End If
    End Sub

    Private Sub WebsocketReceivedHandler(sender As Object, e As TextFrameEventArgs)
        Dim text = e.Text
        If Not String.IsNullOrWhiteSpace(text) Then
            Dim json = CType(JsonConvert.DeserializeObject(text), JObject)
            Dim tokenM = json.GetValue("m")
            If tokenM IsNot Nothing Then
                Dim messageType = tokenM.ToString
                ' Only messages whose "m" equals the request name count as the answer; other
                ' traffic on the socket is ignored.
                If String.Equals(messageType, _RequestString, StringComparison.OrdinalIgnoreCase) AndAlso
                   Not (_TimeoutHasHappened) Then
                    SyncLock _RequestLock
                        If _TimeoutHasHappened Then Exit Sub
                        If _Token.IsCancellationRequested Then Exit Sub
                        _WebsocketAnswerText = text
                        _WebsocketAnswerItem = json
                        _WebsocketAnswerWasReceived = True
                        _ResetEvent.Set()
                    End SyncLock
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the outcome of an earlier call so this instance can be reused; the event is reset so
    ''' Wait blocks again.
    ''' </summary>
    Private Sub ResetStatusVariables()
        _TimeoutHasHappened = False
        _WebsocketAnswerWasReceived = False
        _WebsocketAnswerItem = Nothing
        _ResetEvent.Reset()
    End Sub

    ''' <summary>
    ''' Stopping before setting Interval and starting again makes the countdown begin from zero.
    ''' </summary>
    Private Sub RestartTimer(timer As Timers.Timer, interval As Integer)
        If timer IsNot Nothing Then
            timer.Stop()
            timer.Interval = interval
            timer.Start()
        End If
    End Sub

#End Region 'Private methods

#Region "Events"

    Public Event StatusMessage(sender As Object, message As String)

#Region "Send and log message"

    ''' <summary>
    ''' Writes to the trace unless told not to, then forwards the same text to the progress sink.
    ''' </summary>
    Private Sub SendMessage(message As String, Optional traceMessage As Boolean = True)
        If traceMessage Then
            Trace.TraceInformation(message)
        End If
        RaiseStatusMessage(message)
    End Sub

    ''' <summary>
    ''' Both logging methods only report to the progress sink, so with no sink they do nothing.
    ''' </summary>
    Public Sub LogInfo(info As String) Implements IInitRequest.LogInfo
        RaiseStatusMessage(info)
    End Sub

    Public Sub LogError(ex As Exception, Optional message As String = "") Implements IInitRequest.LogError
        RaiseErrorMessage(ex, message)
    End Sub

    Private Sub RaiseStatusMessage(message As String)
        If _Progress IsNot Nothing Then
            _Progress.Report(ProgressArgs.InfoMessage(message))
        End If
    End Sub

    Private Sub RaiseErrorMessage([error] As Exception, Optional message As String = "")
        If _Progress IsNot Nothing Then
            _Progress.Report(ProgressArgs.ErrorMessage([error], message))
        End If
    End Sub

#End Region 'Send and log message

#End Region 'Events

End Class
