' Sends viewer requests over the websocket through the inherited SendWebsocketRequest, either
' fire-and-forget or as a blocking request that waits for a reply. Each waiting method creates a
' clsCallBackHandler, registers it in _Cache.CachedCallBacks under its CallBackID, sends that ID
' with the request, and blocks the calling thread on a ManualResetEventSlim. The event is released
' by whichever comes first: the handler raising PropertyChanged for ReturnValue, a one-second
' timer tick that finds the deadline passed, or cancellation. A Finally block then stops the
' timer, detaches both handlers and removes the callback from the cache, so each call cleans up
' its own registration.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports Simon_MobileAppWebsocketVBHandler
Imports PelroVan.WPF
Imports SiMon_Classes


Public Class clsWebsocketSender
    Inherits clsWebsocketSenderBase
    Implements IViewerWebsocketSender
    ''' <summary>
    ''' The base constructor receives messenger before logger, the reverse of this constructor's
    ''' parameter order, plus a fixed False; optional arguments left out are passed on as Nothing.
    ''' </summary>
    Public Sub New(cache As clsCacheBase, socket As IWebsocket, Optional logger As ILogger = Nothing, Optional messenger As CommunityToolkit.Mvvm.Messaging.IMessenger = Nothing)
        MyBase.New(cache, socket, messenger, logger, False)
    End Sub

    ''' <summary>
    ''' Supplies the message type the base class asks for as its init request; for this sender it is
    ''' always REQUESTVIEWERINIT.
    ''' </summary>
    Protected Overrides Function GetInitRequest() As clsCacheBase.WebsocketMessageType
        Return clsCacheBase.WebsocketMessageType.REQUESTVIEWERINIT
    End Function

    ''' <summary>
    ''' Sends exportName as a CheckSinglePointForDirective request and blocks until a reply, the
    ''' deadline or cancellation. The result is the reply only when it is a non-blank String other
    ''' than the literal "nothing"; any other reply, and a timeout, give Nothing. On cancellation
    ''' the wait throws OperationCanceledException and the Finally block still cleans up.
    ''' </summary>
    Public Function RequestExportByNameAndWaitForAnswer(ByVal exportName As String, ByVal exportFilePath As String, token As Threading.CancellationToken, Optional waitingInterval As Double = 60) As String

        ' These locals are captured by both lambdas and so are shared between the calling thread,
        ' the thread that raises PropertyChanged and the timer's thread-pool thread.
        Dim timedOut As Boolean = False
        Dim ReturnValue As String = Nothing
        Dim answerReceived As Boolean = False

        Dim valueQueue As New ConcurrentQueue(Of clsValueDate)
        Dim myCallbackHandler As New clsCallBackHandler
        Dim myCallBackID As String = myCallbackHandler.CallBackID
        ' The handler is registered under its ID before the request goes out, and the same ID
        ' travels with the request, so it can be found even for an immediate reply; myCallBackID
        ' is kept for the removal in Finally.
        _Cache.CachedCallBacks.TryAdd(myCallbackHandler.CallBackID, myCallbackHandler)

        Dim myevent = New Threading.ManualResetEventSlim
        ' The deadline is fixed before sending. With the default 60, the first tick whose
        ' SignalTime is at or after now + 60 s declares the timeout, so with one-second ticks the
        ' wait ends roughly 60 to 61 seconds later.
        Dim FinishTime As Date = Date.Now.AddSeconds(waitingInterval)

        Dim handlerP As PropertyChangedEventHandler = Sub(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
                                                          ' Once the timer has declared a timeout, a late
                                                          ' reply is ignored, so ReturnValue stays Nothing and
                                                          ' the event is not set again.
                                                          If timedOut Then Exit Sub
                                                          If e.PropertyName.Equals("ReturnValue") Then
                                                              Try
                                                                  Dim returnedAnswerstream As Object
                                                                  ' Set before any checks so the timer stops treating
                                                                  ' this call as pending even when the reply is then
                                                                  ' rejected.
                                                                  answerReceived = True
                                                                  If AppSettings._DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.logging_some_information)
                                                                  returnedAnswerstream = myCallbackHandler.ReturnValue

                                                                  ' Exit Try still runs Finally, so every rejected
                                                                  ' reply (Nothing, not a String, blank, or the
                                                                  ' literal "nothing") releases the waiter with
                                                                  ' ReturnValue left as Nothing.
                                                                  If returnedAnswerstream Is Nothing Then Exit Try
                                                                  If Not TypeOf returnedAnswerstream Is String Then Exit Try

                                                                  Dim tmpstring As String = CStr(returnedAnswerstream)
                                                                  If String.IsNullOrWhiteSpace(tmpstring) Then Exit Try
                                                                  If tmpstring.Equals("nothing") Then Exit Try

                                                                  ReturnValue = tmpstring

                                                              Finally
                                                                  ' This wakes myevent.Wait on the calling thread;
                                                                  ' without it a rejected reply would leave the caller
                                                                  ' blocked until the deadline.
                                                                  myevent.Set()
                                                              End Try
                                                          End If
                                                      End Sub

        ' Runs on each one-second tick: it does nothing once an answer has arrived, releases the
        ' waiter on cancellation, and otherwise marks a timeout only when the tick's SignalTime
        ' has reached FinishTime.
        Dim handlerE As System.Timers.ElapsedEventHandler = Sub(senderObj As Object, timerargs As System.Timers.ElapsedEventArgs)
                                                                If answerReceived Then Exit Sub
                                                                ' Wait(token) already throws when the token is
                                                                ' cancelled; setting the event here as well is
                                                                ' harmless because this event is waited on only
                                                                ' once.
                                                                If token.IsCancellationRequested Then
                                                                    myevent.Set()
                                                                    Exit Sub
                                                                End If

                                                                If timerargs.SignalTime >= FinishTime Then
                                                                    timedOut = True
                                                                    myevent.Set()
                                                                End If
                                                            End Sub

        ' 1000 ms interval with AutoReset at its default True, so Elapsed keeps firing until Stop
        ' in Finally; it is started only after the request has been sent.
        Dim aTimer As System.Timers.Timer = New System.Timers.Timer(1000)

        Try

            ' Both handlers are attached before the request is sent so that an immediate reply
            ' still reaches handlerP.
            AddHandler aTimer.Elapsed, handlerE
            AddHandler myCallbackHandler.PropertyChanged, handlerP

            Dim waitingForAnswer As clsCacheBase.WebsocketMessageType = clsCacheBase.WebsocketMessageType.CheckSinglePointForDirective
            Dim waitingForAnswerString As String = waitingForAnswer.GetEnumDescription
            Dim infoMsg As String = String.Format(SiMon_Languages.Resources.sending_request, waitingForAnswerString)
            If AppSettings._DebuggerVersion Then Logging.LogInfo(infoMsg)
            SendWebsocketRequest(clsCacheBase.WebsocketMessageType.CheckSinglePointForDirective, exportName, myCallbackHandler.CallBackID, "value", Nothing)

            aTimer.Start()

            ' Blocks the calling thread until either handler sets the event; if the token is
            ' cancelled Wait throws OperationCanceledException instead, which skips the timeout
            ' log but still runs Finally.
            myevent.Wait(token)
            If timedOut Then
                If AppSettings._DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.sending_request_timed_out, waitingForAnswerString, waitingInterval))
            End If

        Finally
            ' The timer is stopped first, then both handlers are detached and the callback is
            ' dropped from the cache, so later ticks and later replies are no longer routed to
            ' this call.
            aTimer.Stop()
            RemoveHandler aTimer.Elapsed, handlerE
            RemoveHandler myCallbackHandler.PropertyChanged, handlerP

            _Cache.CachedCallBacks.TryRemove(myCallBackID, Nothing)

        End Try
        ' Either the accepted reply String or Nothing after a timeout or a rejected reply.
        Return ReturnValue

    End Function
    ''' <summary>
    ''' Same wait pattern as RequestExportByNameAndWaitForAnswer, but it sends the whole clsExport,
    ''' serialized and compressed, as CheckExportForDirectives. The return rules are identical: a
    ''' non-blank String other than "nothing", else Nothing.
    ''' </summary>
    Public Function RequestExportAndWaitForAnswer(ByVal export As clsExport, ByVal exportFilePath As String, token As Threading.CancellationToken, Optional waitingInterval As Double = 60) As String
        Dim timedOut As Boolean = False
        Dim ReturnValue As String = Nothing
        Dim answerReceived As Boolean = False

        Dim valueQueue As New ConcurrentQueue(Of clsValueDate)
        Dim myCallbackHandler As New clsCallBackHandler
        Dim myCallBackID As String = myCallbackHandler.CallBackID
        _Cache.CachedCallBacks.TryAdd(myCallbackHandler.CallBackID, myCallbackHandler)

        Dim myevent = New Threading.ManualResetEventSlim
        Dim FinishTime As Date = Date.Now.AddSeconds(waitingInterval)

        Dim handlerP As PropertyChangedEventHandler = Sub(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
                                                          ' A reply after a timeout is dropped, and
                                                          ' answerReceived below stops the timer from
                                                          ' declaring a timeout once a reply is in.
                                                          If timedOut Then Exit Sub
                                                          If e.PropertyName.Equals("ReturnValue") Then
                                                              Try
                                                                  Dim returnedAnswerstream As Object
                                                                  answerReceived = True
                                                                  If AppSettings._DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.logging_some_information)
                                                                  returnedAnswerstream = myCallbackHandler.ReturnValue

                                                                  If returnedAnswerstream Is Nothing Then Exit Try
                                                                  If Not TypeOf returnedAnswerstream Is String Then Exit Try

                                                                  Dim tmpstring As String = CStr(returnedAnswerstream)
                                                                  If String.IsNullOrWhiteSpace(tmpstring) Then Exit Try
                                                                  ' The literal "nothing" counts as an empty reply, so
                                                                  ' the caller gets Nothing rather than that text.
                                                                  If tmpstring.Equals("nothing") Then Exit Try

                                                                  ReturnValue = tmpstring
                                                              Finally
                                                                  ' Always reached, accepted or not, so the caller is
                                                                  ' released as soon as any ReturnValue change
                                                                  ' arrives.
                                                                  myevent.Set()
                                                              End Try
                                                          End If
                                                      End Sub

        ' Same tick logic as above: it stops after an answer, releases on cancellation and sets
        ' timedOut at the deadline.
        Dim handlerE As System.Timers.ElapsedEventHandler = Sub(senderObj As Object, timerargs As System.Timers.ElapsedEventArgs)
                                                                If answerReceived Then Exit Sub
                                                                If token.IsCancellationRequested Then
                                                                    myevent.Set()
                                                                    Exit Sub
                                                                End If

                                                                If timerargs.SignalTime >= FinishTime Then
                                                                    timedOut = True
                                                                    myevent.Set()
                                                                End If
                                                            End Sub

        Dim aTimer As System.Timers.Timer = New System.Timers.Timer(1000)

        Try

            AddHandler aTimer.Elapsed, handlerE
            AddHandler myCallbackHandler.PropertyChanged, handlerP

            Dim waitingForAnswer As clsCacheBase.WebsocketMessageType = clsCacheBase.WebsocketMessageType.CheckExportForDirectives
            Dim waitingForAnswerString As String = waitingForAnswer.GetEnumDescription
            Dim infoMsg As String = String.Format(SiMon_Languages.Resources.sending_request, waitingForAnswerString)
            If AppSettings._DebuggerVersion Then Logging.LogInfo(infoMsg)

            ' The payload is the serialized export passed through CompressString, not the object
            ' itself.
            Dim exportJson As String = modSerialization.Serialize(Of clsExport)(export)
            Dim filestring As String = CompressString(exportJson)
            ' The message type sent is the same variable used in the log text above.
            SendWebsocketRequest(waitingForAnswer, filestring, myCallbackHandler.CallBackID, "value", Nothing)
            aTimer.Start()

            ' A cancelled token makes this throw OperationCanceledException; Finally still
            ' unregisters the callback.
            myevent.Wait(token)
            If timedOut Then
                If AppSettings._DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.sending_request_timed_out, waitingForAnswerString, waitingInterval))
            End If

        Finally
            aTimer.Stop()
            RemoveHandler aTimer.Elapsed, handlerE
            RemoveHandler myCallbackHandler.PropertyChanged, handlerP

            _Cache.CachedCallBacks.TryRemove(myCallBackID, Nothing)

        End Try
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Sends datakonfigSName and numberOfRequestValues as GETLIMITEDVALUELIST and blocks until
    ''' reply, deadline or cancellation. The result is never Nothing: it starts as an empty list and
    ''' is filled only when the reply is an IEnumerable(Of clsWertMig), so a timeout or a reply of
    ''' another type gives an empty list.
    ''' </summary>
    Public Function RequestValueListAndWaitForAnswer(ByVal datakonfigSName As String, numberOfRequestValues As Integer, token As Threading.CancellationToken, Optional waitingInterval As Double = 60) As List(Of clsWertMig) Implements IViewerWebsocketSender.RequestValueListAndWaitForAnswer
        Dim timedOut As Boolean = False
        ' Created up front so callers always get a list, even when no usable reply arrives.
        Dim ReturnValue As New List(Of clsWertMig)
        Dim answerReceived As Boolean = False

        Dim valueQueue As New ConcurrentQueue(Of clsValueDate)
        Dim myCallbackHandler As New clsCallBackHandler
        Dim myCallBackID As String = myCallbackHandler.CallBackID
        _Cache.CachedCallBacks.TryAdd(myCallbackHandler.CallBackID, myCallbackHandler)

        Dim myevent = New Threading.ManualResetEventSlim
        Dim FinishTime As Date = Date.Now.AddSeconds(waitingInterval)

        Dim handlerP As PropertyChangedEventHandler = Sub(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
                                                          If timedOut Then Exit Sub
                                                          If e.PropertyName.Equals("ReturnValue") Then
                                                              Try
                                                                  Dim returnedAnswerstream As Object
                                                                  answerReceived = True
                                                                  If AppSettings._DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.log_information)
                                                                  returnedAnswerstream = myCallbackHandler.ReturnValue

                                                                  If returnedAnswerstream Is Nothing Then Exit Try
                                                                  ' Any IEnumerable(Of clsWertMig), such as a List or
                                                                  ' an array of them, passes this check; a reply of
                                                                  ' any other type is dropped and the list stays
                                                                  ' empty.
                                                                  If Not TypeOf returnedAnswerstream Is IEnumerable(Of clsWertMig) Then Exit Try
                                                                  Dim respList As IEnumerable(Of clsWertMig) = DirectCast(returnedAnswerstream, IEnumerable(Of clsWertMig))
                                                                  ' The items are copied before Finally sets the
                                                                  ' event, so the caller wakes to an already filled
                                                                  ' list.
                                                                  ReturnValue.AddRange(respList)

                                                              Finally
                                                                  myevent.Set()
                                                              End Try
                                                          End If
                                                      End Sub

        ' Same tick logic: idle after an answer, releases on cancellation, sets timedOut once
        ' SignalTime reaches FinishTime.
        Dim handlerE As System.Timers.ElapsedEventHandler = Sub(senderObj As Object, timerargs As System.Timers.ElapsedEventArgs)
                                                                If answerReceived Then Exit Sub
                                                                If token.IsCancellationRequested Then
                                                                    myevent.Set()
                                                                    Exit Sub
                                                                End If

                                                                If timerargs.SignalTime >= FinishTime Then
                                                                    timedOut = True
                                                                    myevent.Set()
                                                                End If
                                                            End Sub

        Dim aTimer As System.Timers.Timer = New System.Timers.Timer(1000)

        Try

            AddHandler aTimer.Elapsed, handlerE
            AddHandler myCallbackHandler.PropertyChanged, handlerP

            Dim waitingForAnswer As clsCacheBase.WebsocketMessageType = clsCacheBase.WebsocketMessageType.GETLIMITEDVALUELIST
            Dim waitingForAnswerString As String = waitingForAnswer.GetEnumDescription
            Dim infoMsg As String = String.Format(SiMon_Languages.Resources.sending_request, waitingForAnswerString)
            If AppSettings._DebuggerVersion Then Logging.LogInfo(infoMsg)

            ' Name and count are joined by a pipe, e.g. "Tank1" with 500 gives "Tank1|500".
            Dim filestring As String = String.Format("{0}|{1}", datakonfigSName, numberOfRequestValues)
            SendWebsocketRequest(waitingForAnswer, filestring, myCallbackHandler.CallBackID, "value", Nothing)
            aTimer.Start()

            ' Throws OperationCanceledException on cancellation; otherwise returns once a handler
            ' sets the event.
            myevent.Wait(token)
            If timedOut Then
                If AppSettings._DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.sending_request_timed_out, waitingForAnswerString, waitingInterval))
            End If

        Finally
            aTimer.Stop()
            RemoveHandler aTimer.Elapsed, handlerE
            RemoveHandler myCallbackHandler.PropertyChanged, handlerP

            _Cache.CachedCallBacks.TryRemove(myCallBackID, Nothing)

        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Sends username and password as REQUESTSHORTTIMECHANGEDPW and blocks for an Integer reply.
    ''' ReturnValue starts as Nothing, which for Integer is 0, so a timeout or a non-Integer reply
    ''' returns 0, the same value the caller sees when the reply itself is 0.
    ''' </summary>
    Public Function RequestPWChangeLoginAndWaitForAnswer(username As String, password As String, token As Threading.CancellationToken, Optional waitingInterval As Double = 60) As Integer
        Dim timedOut As Boolean = False
        Dim ReturnValue As Integer = Nothing
        Dim answerReceived As Boolean = False

        Dim valueQueue As New ConcurrentQueue(Of clsValueDate)
        Dim myCallbackHandler As New clsCallBackHandler
        Dim myCallBackID As String = myCallbackHandler.CallBackID
        _Cache.CachedCallBacks.TryAdd(myCallbackHandler.CallBackID, myCallbackHandler)

        Dim myevent = New Threading.ManualResetEventSlim
        Dim FinishTime As Date = Date.Now.AddSeconds(waitingInterval)

        Dim handlerP As PropertyChangedEventHandler = Sub(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
                                                          If timedOut Then Exit Sub
                                                          If e.PropertyName.Equals("ReturnValue") Then
                                                              Try
                                                                  Dim returnedAnswerstream As Object
                                                                  answerReceived = True
                                                                  If AppSettings._DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.log_information)
                                                                  returnedAnswerstream = myCallbackHandler.ReturnValue

                                                                  If returnedAnswerstream Is Nothing Then Exit Try
                                                                  ' Only a boxed Integer is accepted; a numeric String
                                                                  ' or a Long is not converted and the result stays 0.
                                                                  If Not TypeOf returnedAnswerstream Is Integer Then Exit Try
                                                                  ReturnValue = CInt(returnedAnswerstream)

                                                              Finally
                                                                  myevent.Set()
                                                              End Try
                                                          End If
                                                      End Sub

        ' Same tick logic as the other waiting methods.
        Dim handlerE As System.Timers.ElapsedEventHandler = Sub(senderObj As Object, timerargs As System.Timers.ElapsedEventArgs)
                                                                If answerReceived Then Exit Sub
                                                                If token.IsCancellationRequested Then
                                                                    myevent.Set()
                                                                    Exit Sub
                                                                End If

                                                                If timerargs.SignalTime >= FinishTime Then
                                                                    timedOut = True
                                                                    myevent.Set()
                                                                End If
                                                            End Sub

        Dim aTimer As System.Timers.Timer = New System.Timers.Timer(1000)

        Try

            AddHandler aTimer.Elapsed, handlerE
            AddHandler myCallbackHandler.PropertyChanged, handlerP

            Dim waitingForAnswer As clsCacheBase.WebsocketMessageType = clsCacheBase.WebsocketMessageType.REQUESTSHORTTIMECHANGEDPW
            Dim waitingForAnswerString As String = waitingForAnswer.GetEnumDescription
            Dim infoMsg As String = String.Format(SiMon_Languages.Resources.sending_request, waitingForAnswerString)
            If AppSettings._DebuggerVersion Then Logging.LogInfo(infoMsg)

            ' The fields are joined with "|simonsplit|", e.g. user "a" and password "b" give
            ' "a|simonsplit|b".
            Dim filestring As String = String.Format("{0}|simonsplit|{1}", username, password)
            SendWebsocketRequest(waitingForAnswer, filestring, myCallbackHandler.CallBackID, "value", Nothing)
            aTimer.Start()

            myevent.Wait(token)
            If timedOut Then
                If AppSettings._DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.sending_request_timed_out, waitingForAnswerString, waitingInterval))
            End If

        Finally
            ' Same cleanup order as in the other waiting methods: timer, handlers, then the cache
            ' entry.
            aTimer.Stop()
            RemoveHandler aTimer.Elapsed, handlerE
            RemoveHandler myCallbackHandler.PropertyChanged, handlerP

            _Cache.CachedCallBacks.TryRemove(myCallBackID, Nothing)

        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Sends SHORTTIMECHANGEPW with the same "user|simonsplit|password" payload, but with an empty
    ''' callback ID and no wait, so nothing is registered in the cache and no answer is awaited
    ''' here.
    ''' </summary>
    Public Sub SendPasswordChange(username As String, password As String) Implements IViewerWebsocketSender.SendPasswordChange
        Dim waitingForAnswer As clsCacheBase.WebsocketMessageType = clsCacheBase.WebsocketMessageType.SHORTTIMECHANGEPW
        Dim waitingForAnswerString As String = waitingForAnswer.GetEnumDescription
        Dim infoMsg As String = String.Format(SiMon_Languages.Resources.sending_request, waitingForAnswerString)
        If AppSettings._DebuggerVersion Then Logging.LogInfo(infoMsg)

        Dim filestring As String = String.Format("{0}|simonsplit|{1}", username, password)
        SendWebsocketRequest(waitingForAnswer, filestring, "", "value", Nothing)
    End Sub

    Public Sub SendViewerMacro(macro As clsMacro) Implements IViewerWebsocketSender.SendViewerMacro
        Dim waitingForAnswer As clsCacheBase.WebsocketMessageType = clsCacheBase.WebsocketMessageType.CALLVIEWERMACRO
        Dim waitingForAnswerString As String = waitingForAnswer.GetEnumDescription
        Dim infoMsg As String = String.Format(SiMon_Languages.Resources.sending_request, waitingForAnswerString)
        If AppSettings._DebuggerVersion Then Logging.LogInfo(infoMsg)

        ' The macro is serialized and then compressed with modWebsocket.CompressString, the same
        ' two steps used for exports.
        Dim filestring As String = modWebsocket.CompressString(modSerialization.Serialize(Of clsMacro)(macro))
        SendWebsocketRequest(waitingForAnswer, filestring, "", "value", Nothing)

    End Sub

    ''' <summary>
    ''' Fire-and-forget REQUESTVIEWERXAMLS with empty payload and empty callback ID; nothing here
    ''' waits for the answer.
    ''' </summary>
    Public Sub RequestXamls() Implements IViewerWebsocketSender.RequestXamls
        Dim waitingForAnswer As clsCacheBase.WebsocketMessageType = clsCacheBase.WebsocketMessageType.REQUESTVIEWERXAMLS
        Dim waitingForAnswerString As String = waitingForAnswer.GetEnumDescription
        Dim infoMsg As String = String.Format(SiMon_Languages.Resources.sending_request, waitingForAnswerString)
        If AppSettings._DebuggerVersion Then Logging.LogInfo(infoMsg)

        SendWebsocketRequest(waitingForAnswer, "", "", "value", Nothing)
    End Sub

    ''' <summary>
    ''' Fire-and-forget REQUESTVERSION with empty payload and empty callback ID, like RequestXamls.
    ''' </summary>
    Public Sub RequestHostVersion() Implements IViewerWebsocketSender.RequestHostVersion
        Dim waitingForAnswer As clsCacheBase.WebsocketMessageType = clsCacheBase.WebsocketMessageType.REQUESTVERSION
        Dim waitingForAnswerString As String = waitingForAnswer.GetEnumDescription
        Dim infoMsg As String = String.Format(SiMon_Languages.Resources.sending_request, waitingForAnswerString)
        If AppSettings._DebuggerVersion Then Logging.LogInfo(infoMsg)

        SendWebsocketRequest(waitingForAnswer, "", "", "value", Nothing)
    End Sub


    ''' <summary>
    ''' Private blocking request for REQUESTTEMPLATE with requestParameter as payload; it returns no
    ''' value, so the wait only decides when the call returns, after a reply, the deadline, or an
    ''' OperationCanceledException on cancellation.
    ''' </summary>
    Private Sub RequestTemplate(ByVal requestParameter As String, token As Threading.CancellationToken, Optional waitingInterval As Double = 60)
        Dim timedOut As Boolean = False
        Dim answerReceived As Boolean = False

        Dim valueQueue As New ConcurrentQueue(Of clsValueDate)
        Dim myCallbackHandler As New clsCallBackHandler
        Dim myCallBackID As String = myCallbackHandler.CallBackID
        _Cache.CachedCallBacks.TryAdd(myCallbackHandler.CallBackID, myCallbackHandler)

        Dim myevent = New Threading.ManualResetEventSlim
        Dim FinishTime As Date = Date.Now.AddSeconds(waitingInterval)

        Dim handlerP As PropertyChangedEventHandler = Sub(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
                                                          ' As elsewhere, a reply after a timeout is ignored
                                                          ' and answerReceived keeps the timer from declaring
                                                          ' one later.
                                                          If timedOut Then Exit Sub
                                                          If e.PropertyName.Equals("ReturnValue") Then
                                                              Try

                                                                  answerReceived = True
                                                                  If AppSettings._DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.log_information)
                                                                  Dim answer As Object = myCallbackHandler.ReturnValue

                                                              Finally
                                                                  ' Any ReturnValue change releases the caller; the
                                                                  ' reply is not checked here.
                                                                  myevent.Set()
                                                              End Try
                                                          End If
                                                      End Sub

        ' Same tick logic as the other waiting methods.
        Dim handlerE As System.Timers.ElapsedEventHandler = Sub(senderObj As Object, timerargs As System.Timers.ElapsedEventArgs)
                                                                If answerReceived Then Exit Sub
                                                                If token.IsCancellationRequested Then
                                                                    myevent.Set()
                                                                    Exit Sub
                                                                End If

                                                                If timerargs.SignalTime >= FinishTime Then
                                                                    timedOut = True
                                                                    myevent.Set()
                                                                End If
                                                            End Sub

        Dim aTimer As System.Timers.Timer = New System.Timers.Timer(1000)

        Try

            AddHandler aTimer.Elapsed, handlerE
            AddHandler myCallbackHandler.PropertyChanged, handlerP

            Dim waitingForAnswer As clsCacheBase.WebsocketMessageType = clsCacheBase.WebsocketMessageType.REQUESTTEMPLATE
            Dim waitingForAnswerString As String = waitingForAnswer.GetEnumDescription
            Dim infoMsg As String = String.Format(SiMon_Languages.Resources.sending_request, waitingForAnswerString)
            If AppSettings._DebuggerVersion Then Logging.LogInfo(infoMsg)

            SendWebsocketRequest(waitingForAnswer, requestParameter, myCallbackHandler.CallBackID, "value", Nothing)
            aTimer.Start()

            ' Blocks the calling thread until a handler sets the event or the token is cancelled.
            myevent.Wait(token)
            If timedOut Then
                If AppSettings._DebuggerVersion Then Logging.LogInfo(String.Format(SiMon_Languages.Resources.sending_request_timed_out, waitingForAnswerString, waitingInterval))
            End If

        Finally
            ' Stops the timer, detaches both handlers and removes the callback, as in the other
            ' waiting methods.
            aTimer.Stop()
            RemoveHandler aTimer.Elapsed, handlerE
            RemoveHandler myCallbackHandler.PropertyChanged, handlerP

            _Cache.CachedCallBacks.TryRemove(myCallBackID, Nothing)

        End Try

    End Sub


End Class
