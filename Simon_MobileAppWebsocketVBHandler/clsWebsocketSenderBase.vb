' Sends requests to a websocket server and, for most request kinds, blocks the calling thread
' until an answer arrives, the caller's token is cancelled, or a deadline passes. The waiting
' methods share one pattern. They register a clsCallBackHandler in the cache's CachedCallBacks
' under a fresh id, hook an answer signal (a messenger message, a PropertyChanged on the handler,
' or a ValueChanged on a cached DK), and send the message. A one-second timer then checks
' cancellation and the deadline, and either path releases a ManualResetEventSlim. Finally blocks
' unhook everything. DK posting either updates a local viewer variable or sends a PostDK message,
' and the init request is delegated to clsInitRequest, raising InitRequestDone on success.
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Threading
Imports System.Timers
Imports CommunityToolkit.Mvvm.Messaging
Imports Timer = System.Timers.Timer
Imports System.ComponentModel
Imports System.Threading.Tasks

''' <summary>
''' Derived classes only have to supply GetInitRequest; every other send and wait routine works on
''' the injected cache, socket and messenger.
''' </summary>
Public MustInherit Class clsWebsocketSenderBase
    Implements IWebsocketSender

    ''' <summary>
    ''' Supplies CachedCallBacks (in-flight callback handlers keyed by id), NewDKCacheDictionary for
    ''' name lookups and xNetDKOnStartUp for the reload wait.
    ''' </summary>
    Protected ReadOnly _Cache As clsCacheBase
    Protected ReadOnly _Logger As ILogger
    ''' <summary>
    ''' Gates every logger call in RequestDiagramDataAndWaitForResult, which is why a Nothing logger
    ''' is only reached when this is True.
    ''' </summary>
    Protected ReadOnly _Debug As Boolean
    ''' <summary>
    ''' SendSaveRequestAndWaitForAnswer listens on this messenger for IncreaseImportCountMessage, so
    ''' a save answer is only noticed if something publishes that message here.
    ''' </summary>
    Protected ReadOnly _Messenger As IMessenger
    Protected ReadOnly _Socket As IWebsocket


    ''' <summary>
    ''' Read by SendInitRequestAndWaitForAnswerAsync to choose which message type the init request
    ''' uses.
    ''' </summary>
    Protected MustOverride Function GetInitRequest() As clsCacheBase.WebsocketMessageType


    Public ReadOnly Property Socket As IWebsocket Implements IWebsocketSender.Socket
        Get
            Return _Socket
        End Get
    End Property


    ''' <summary>
    ''' Instantiates a websocket sender
    ''' </summary>
    ''' <param name="cache">Should be instance of master-viewer, phone-viewer or server-setting-server-program</param>
    ''' <param name="socket">Should be current instance of <see cref="IWebsocket"/></param>
    ''' <param name="websocketMessenger">Should be a messenger responsible for communication with the websocket. Note: <see cref="clsWebsocketSenderBase"/> holds functionality to use <see cref="SendSaveRequestAndWaitForAnswer"/>, which depends on implemented communication via this messenger</param>
    ''' <param name="debug">Is used for logging/debugging. Normal flags like disableLogging or disableDebugging are not applied to this class; if <paramref name="debug"/>=False, nothing should be logged, if =True everything should be logged</param>
    Public Sub New(ByVal cache As clsCacheBase, ByVal socket As IWebsocket, ByVal websocketMessenger As IMessenger, Optional logger As ILogger = Nothing, Optional ByVal debug As Boolean = False)
        _Logger = logger
        _Cache = cache
        _Socket = socket
        _Debug = debug
        _Messenger = websocketMessenger
    End Sub
    ''' <summary>
    ''' The enum's description string is the wire method name; if it is empty or whitespace, nothing
    ''' is sent and no error is raised.
    ''' </summary>
    Public Sub SendWebsocketRequest(ByVal request As clsCacheBase.WebsocketMessageType, Optional value As String = "", Optional callBackID As String = "", Optional ByVal nameForValue As String = "value", Optional ByVal paramKeyValues As Dictionary(Of String, String) = Nothing) Implements IWebsocketSender.SendWebsocketRequest
        Dim method As String = request.GetEnumDescription
        If Not String.IsNullOrWhiteSpace(method) Then
            SendWebsocketRequest(method, value, callBackID, nameForValue, paramKeyValues)
        End If
    End Sub

    ''' <summary>
    ''' No callback id is generated here: the id passed in is returned unchanged, so the default is
    ''' an empty string. The final flag is True only for the method names "postdk" or "realtimedk",
    ''' compared case-insensitively.
    ''' </summary>
    Public Function SendWebsocketRequest(ByVal method As String, Optional ByVal value As String = "", Optional callbackid As String = "", Optional nameforvalue As String = "value", Optional ByVal paramKeyValues As Dictionary(Of String, String) = Nothing) As String Implements IWebsocketSender.SendWebsocketRequest
        Dim message = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(_Socket.GetActiveClient.WebSocketServiceID, method, value, callbackid, nameforvalue, paramKeyValues, _Socket.GetWSBase, False, method.ToLower = "postdk" OrElse method.ToLower = "realtimedk")
        _Socket.SendWebSocket(message)
        Return callbackid
    End Function

    ''' <summary>
    ''' Returns True only if an IncreaseImportCountMessage arrives on the messenger before the
    ''' deadline or cancellation. The message is sent with an empty callback id, so any such message
    ''' received during the wait counts as the answer.
    ''' </summary>
    Public Function SendSaveRequestAndWaitForAnswer(ByVal messageType As clsCacheBase.WebsocketMessageType, ByVal data As String, ByVal token As CancellationToken, Optional ByVal waitingInterval As Integer = 10, Optional ByVal progress As IProgress(Of String) = Nothing, Optional ByVal valueIdentifier As String = "value") As Boolean Implements IWebsocketSender.SendSaveRequestAndWaitForAnswer

        Dim addedCB As New clsCallBackHandler
        Dim cbID As String = addedCB.CallBackID
        ' The handler is stored only for the duration of this call and removed again in the
        ' Finally block.
        _Cache.CachedCallBacks.TryAdd(cbID, addedCB)

        'https://learn.microsoft.com/en-us/dotnet/api/system.threading.manualresetevent?view=net-8.0
        Dim ResetEvent As New ManualResetEventSlim
        ' These captured locals are written by the messenger handler and the timer thread and read
        ' by the waiting thread after Wait returns.
        Dim success As Boolean = False
        Dim timedOut As Boolean = False

        ' The deadline is only checked on ticks, so a timeout is noticed up to about one second
        ' late. For example, waitingInterval 10 ends after roughly 10 to 11 seconds.
        Dim cancellationTimer As New Timer(1000)
        ' A waitingInterval of 0 or less yields Date.MaxValue, so the deadline never trips and
        ' only an answer or the token ends the wait.
        Dim timeOut As Date = If(waitingInterval > 0, Date.Now.AddSeconds(waitingInterval), Date.MaxValue)

        ' Fresh recipient object, so the Unregister in Finally removes only this call's
        ' registration and not other listeners of the same message type.
        Dim msgReceiver As New Object

        Dim _messageHandler As MessageHandler(Of Object, IncreaseImportCountMessage) = Sub(sender, args)
                                                                                           ' Ignores answers that arrive after the timer
                                                                                           ' declared a timeout, so a late answer cannot flip
                                                                                           ' the result to True.
                                                                                           If timedOut Then Return
                                                                                           ' Returns without setting the event; the wait still
                                                                                           ' ends because Wait(token) observes the same token.
                                                                                           If token.IsCancellationRequested Then
                                                                                               progress?.Report("Received answer, but operation was cancelled")
                                                                                               Return
                                                                                           End If

                                                                                           progress?.Report("Received answer")

                                                                                           success = True

                                                                                           Try
                                                                                           Finally
                                                                                               ResetEvent.Set()
                                                                                           End Try

                                                                                       End Sub

        ' Runs on a thread-pool thread every second and does nothing once an answer has set
        ' success.
        Dim cancellationAction As New ElapsedEventHandler(Sub(sender, e)
                                                              If success Then Return
                                                              If token.IsCancellationRequested Then
                                                                  progress?.Report("Operation has been cancelled")
                                                                  ResetEvent.Set()
                                                                  Return
                                                              End If

                                                              If e.SignalTime >= timeOut Then
                                                                  timedOut = True
                                                                  progress?.Report("Operation timed out")
                                                                  ResetEvent.Set()
                                                              End If
                                                          End Sub)

        Try
            AddHandler cancellationTimer.Elapsed, cancellationAction

            ' Registering before sending ensures an answer that arrives immediately after the send
            ' is not missed.
            Me._Messenger.Register(Of IncreaseImportCountMessage)(msgReceiver, _messageHandler)

            Dim message = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(_Socket.GetActiveClient.WebSocketServiceID, messageType.GetEnumDescription, data, "", valueIdentifier, Nothing, _Socket.GetWSBase, False, False)
            _Socket.SendWebSocket(message)

            ' The deadline was computed before the send, so send time counts towards
            ' waitingInterval.
            cancellationTimer.Start()
            ' Throws OperationCanceledException if the token is cancelled while waiting, which is
            ' caught below; if the timer sets the event first, Wait returns normally instead.
            ResetEvent.Wait(token)
            ' Neither flag set means the event was released by the cancellation branch of the
            ' timer.
            If Not timedOut AndAlso Not success Then
                progress?.Report("Operation has been cancelled")
            End If

        Catch ex As OperationCanceledException
            progress?.Report("Operation has been cancelled")
        Finally
            ' Stopping and unhooking the timer first keeps a late tick from touching state after
            ' return; the messenger and cache entries are then released.
            cancellationTimer.Stop()
            RemoveHandler cancellationTimer.Elapsed, cancellationAction
            Me._Messenger.Unregister(Of IncreaseImportCountMessage)(msgReceiver)
            _Cache.CachedCallBacks.TryRemove(cbID, Nothing)
        End Try
        Return success


    End Function

    ''' <summary>
    ''' Blank username or password returns False without sending anything. waitingInterval is
    ''' converted from seconds to milliseconds for clsLogin (10 becomes 10000), and the result is
    ''' clsLogin's WasSuccessful.
    ''' </summary>
    Public Function CheckLoginDataAndWaitForAnswer(ByVal username As String, ByVal password As String, ByVal token As CancellationToken, Optional ByVal waitingInterval As Integer = 10) As Boolean Implements IWebsocketSender.CheckLoginDataAndWaitForAnswer
        If String.IsNullOrWhiteSpace(username) Then Return False
        If String.IsNullOrWhiteSpace(password) Then Return False
        Dim login As ILogin = New clsLogin(_Socket, waitingInterval * 1000, False, "ViewerLogin", Nothing)
        Dim result = login.SendAndWaitForLoginRequest(username, password)
        Return result.WasSuccessful
    End Function

    ''' <summary>
    ''' Returns False at once for a Nothing or empty list. On an answer, binaries are copied onto
    ''' the caller's own clsBilder objects, so the return value only reports whether an answer came
    ''' in time.
    ''' </summary>
    Public Function RequestImageBinariesAndWaitForAnswer(ByVal images As List(Of clsBilder), ByVal token As CancellationToken, Optional ByVal waitingInterval As Integer = 120, Optional ByVal progress As IProgress(Of String) = Nothing) As Boolean Implements IWebsocketSender.RequestImageBinariesAndWaitForAnswer

        If images Is Nothing OrElse images.Count = 0 Then Return False

        Dim callBackID As String
        Dim cbh As New clsCallBackHandler

        callBackID = cbh.CallBackID
        _Cache.CachedCallBacks.TryAdd(callBackID, cbh)

        'https://learn.microsoft.com/en-us/dotnet/api/system.threading.manualresetevent?view=net-8.0
        Dim ResetEvent As New ManualResetEventSlim
        Dim success As Boolean = False
        Dim timedOut As Boolean = False

        Dim cancellationTimer As New Timer(1000)
        Dim timeOut As Date = Date.Now.AddSeconds(waitingInterval)

        Dim resultReceivedAction As New PropertyChangedEventHandler(
            Sub(sender, args)
                If timedOut Then Return
                ' For a Nothing PropertyName the comparison yields Nothing, the If does not fire,
                ' and the event is treated as an answer; only other property names are skipped.
                If args.PropertyName?.Equals("ReturnValue") = False Then Return
                ' Unlike the save request, cancellation here releases the wait directly from the
                ' handler.
                If (token.IsCancellationRequested) Then
                    progress?.Report("Received answer, but operation was cancelled")
                    ResetEvent.Set()
                    Return
                End If

                progress?.Report("Received answer")
                ' success is set before the payload is examined, so an answer of an unexpected
                ' type still returns True but leaves the binaries untouched.
                success = True

                Try
                    Dim binaries As Object = cbh.ReturnValue
                    If (TypeOf binaries Is List(Of clsBilder)) Then
                        For Each binary In CType(binaries, List(Of clsBilder))
                            ' Matches by ID; returned items with no matching original are skipped,
                            ' and originals with no returned item keep their old Binary.
                            Dim original As clsBilder = images.Find(Function(x) x.ID = binary.ID)
                            If original Is Nothing Then Continue For
                            original.Binary = binary.Binary
                        Next
                    End If
                Finally
                    ResetEvent.Set()
                End Try
            End Sub)

        Dim cancellationAction As New ElapsedEventHandler(
            Sub(sender, e)
                If success Then Return
                If (token.IsCancellationRequested) Then
                    progress?.Report("Operation has been cancelled")
                    ResetEvent.Set()
                    Return
                End If

                If e.SignalTime >= timeOut Then
                    timedOut = True
                    progress?.Report("Operation timed out")
                    ResetEvent.Set()
                End If
            End Sub)

        Try
            AddHandler cancellationTimer.Elapsed, cancellationAction

            AddHandler cbh.PropertyChanged, resultReceivedAction

            ' IDs are joined with "|", for example IDs 4, 7 and 9 become "4|7|9", and the callback
            ' id lets the answer be routed to cbh.
            Dim value As String = String.Join("|", images.Select(Function(x) x.ID))
            SendWebsocketRequest(clsCacheBase.WebsocketMessageType.GetBinaries, value, callBackID, "value")

            cancellationTimer.Start()
            ResetEvent.Wait(token)
            If Not timedOut AndAlso Not success Then
                progress?.Report("Operation has been cancelled")
            End If
        Finally
            cancellationTimer.Stop()
            RemoveHandler cancellationTimer.Elapsed, cancellationAction

            RemoveHandler cbh.PropertyChanged, resultReceivedAction
            _Cache.CachedCallBacks.TryRemove(callBackID, Nothing)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Sends GetDKs with no value and returns True once the callback's ReturnValue changes in time.
    ''' No progress is reported and the returned data is not read here.
    ''' </summary>
    Public Function RequestDKsAndWaitForAnswer(ByVal token As CancellationToken, Optional ByVal waitingInterval As Integer = 120, Optional ByVal progress As IProgress(Of String) = Nothing) As Boolean Implements IWebsocketSender.RequestDKsAndWaitForAnswer

        Dim callBackID As String
        Dim cbh As New clsCallBackHandler

        callBackID = cbh.CallBackID
        _Cache.CachedCallBacks.TryAdd(callBackID, cbh)

        'https://learn.microsoft.com/en-us/dotnet/api/system.threading.manualresetevent?view=net-8.0
        Dim ResetEvent As New ManualResetEventSlim
        Dim success As Boolean = False
        Dim timedOut As Boolean = False

        Dim cancellationTimer As New Timer(1000)
        Dim timeOut As Date = Date.Now.AddSeconds(waitingInterval)

        Dim resultReceivedAction As New PropertyChangedEventHandler(
            Sub(sender, args)
                If timedOut Then Return
                ' As in the image request, a Nothing property name is treated as an answer.
                If args.PropertyName?.Equals("ReturnValue") = False Then Return
                If (token.IsCancellationRequested) Then
                    ResetEvent.Set()
                    Return
                End If

                success = True

                ResetEvent.Set()

            End Sub)

        Dim cancellationAction As New ElapsedEventHandler(
            Sub(sender, e)
                If success Then Return
                If (token.IsCancellationRequested) Then
                    ResetEvent.Set()
                    Return
                End If

                If e.SignalTime >= timeOut Then
                    timedOut = True
                    ResetEvent.Set()
                End If
            End Sub)

        Try
            AddHandler cancellationTimer.Elapsed, cancellationAction

            AddHandler cbh.PropertyChanged, resultReceivedAction
            SendWebsocketRequest(clsCacheBase.WebsocketMessageType.GetDKs, Nothing, callBackID, "value")

            cancellationTimer.Start()
            ' A cancelled token makes Wait throw OperationCanceledException; there is no Catch, so
            ' it propagates to the caller after the Finally cleanup.
            ResetEvent.Wait(token)
        Finally
            cancellationTimer.Stop()
            RemoveHandler cancellationTimer.Elapsed, cancellationAction

            RemoveHandler cbh.PropertyChanged, resultReceivedAction
            _Cache.CachedCallBacks.TryRemove(callBackID, Nothing)
        End Try
        Return success

    End Function

    ''' <summary>
    ''' Requires _Cache.xNetDKOnStartUp. Any change of its "lastvalueupdate" (raised once a pushed
    ''' value is written) ends the wait, and only a value of 1 sets success.
    ''' </summary>
    Public Function SendReloadHostRequestAndWaitUntilFinished(ByVal token As CancellationToken, Optional waitingInterval As Integer = 30, Optional ByVal progress As IProgress(Of String) = Nothing) As Boolean Implements IWebsocketSender.SendReloadHostRequestAndWaitUntilFinished

        ' Nothing here returns False immediately without sending the reload request.
        Dim onStartUpDK = _Cache.xNetDKOnStartUp

        If onStartUpDK Is Nothing Then
            progress?.Report("Reload: OnStartUp-dk was null")
            Return False
        End If

        'https://learn.microsoft.com/en-us/dotnet/api/system.threading.manualresetevent?view=net-8.0
        Dim ResetEvent As New ManualResetEventSlim
        Dim success As Boolean = False
        ' Serves as the timed-out flag; once set, later value changes are ignored.
        Dim wasInit As Boolean = False

        Dim cancellationTimer As New Timer(1000)
        Dim timeOut As Date = If(waitingInterval > 0, Date.Now.AddSeconds(waitingInterval), Date.MaxValue)

        Dim resultReceivedAction As New PropertyChangedEventHandler(
            Sub(sender, args)
                ' Reports every value change, including ones that are then filtered out below.
                progress?.Report($"@OnStartUp-DK value change, property name: {args.PropertyName}")

                If wasInit Then Return
                If args?.PropertyName?.Equals("lastvalueupdate") = False Then Return
                ' Returns without releasing the wait; the wait ends through the token instead.
                If (token.IsCancellationRequested) Then
                    progress?.Report("Reload: Received answer, but operation was cancelled")
                    Return
                End If

                If onStartUpDK.lastvalueint = 1 Then progress?.Report("Reload: Received answer") : success = True

                Try
                Finally
                    ResetEvent.Set()
                End Try

            End Sub)

        Dim cancellationAction As New ElapsedEventHandler(
            Sub(sender, e)
                If success Then Return
                ' The timer does not set the event on cancellation; the Wait(token) below throws
                ' and that exception is swallowed.
                If (token.IsCancellationRequested) Then
                    progress?.Report("Reload: Operation has been cancelled")
                    Return
                End If

                If e.SignalTime >= timeOut Then
                    wasInit = True
                    progress?.Report("Reload: Operation timed out")
                    ResetEvent.Set()
                End If

            End Sub)

        Try
            ' Resetting to "0" before hooking ValueChanged keeps a stale 1 from an earlier reload
            ' from being taken as this answer, and the reset itself cannot end the wait.
            onStartUpDK.LastValue = 0.ToString
            AddHandler cancellationTimer.Elapsed, cancellationAction
            AddHandler onStartUpDK.ValueChanged, resultReceivedAction
            Dim message = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(_Socket.GetActiveClient.WebSocketServiceID, clsCacheBase.WebsocketMessageType.ReloadHost.GetEnumDescription, "", "", "value", Nothing, _Socket.GetWSBase, False, False)
            _Socket.SendWebSocket(message)

            cancellationTimer.Start()
            ' Swallows any exception from Wait, including cancellation, so this method returns
            ' False rather than throwing.
            Try
                ResetEvent.Wait(token)
            Catch ex As Exception

            End Try

            If Not wasInit AndAlso Not success Then
                progress?.Report("Reload: Operation has been cancelled")
            End If
        Finally
            cancellationTimer.Stop()
            RemoveHandler cancellationTimer.Elapsed, cancellationAction

            ' No callback handler was registered for this request, so only the event hooks need
            ' undoing.
            RemoveHandler onStartUpDK.ValueChanged, resultReceivedAction
        End Try


        Return success
    End Function


    ''' <summary>
    ''' The numeric overloads format the value with ToWebsocketString and fall through to the string
    ''' overloads.
    ''' </summary>
    Public Sub PostDKToWebsocket(ByVal datakonfigSname As String, ByVal value As Double, Optional ByVal timestamp As String = "") Implements IWebsocketSender.PostDKToWebsocket
        Dim strvalue = value.ToWebsocketString
        PostDKToWebsocket(datakonfigSname, strvalue, timestamp)
    End Sub
    Public Sub PostDKToWebsocket(ByVal dk As clsDataKonfig, ByVal value As Double, Optional ByVal timestamp As String = "") Implements IWebsocketSender.PostDKToWebsocket
        Dim strvalue = value.ToWebsocketString
        PostDKToWebsocket(dk, strvalue, timestamp)
    End Sub
    ''' <summary>
    ''' Names found in NewDKCacheDictionary go through the DK overload and may stay local; unknown
    ''' names are still sent to the websocket as given.
    ''' </summary>
    Public Sub PostDKToWebsocket(ByVal datakonfigSname As String, ByVal value As String, Optional ByVal timestamp As String = "") Implements IWebsocketSender.PostDKToWebsocket
        Dim dk As clsDataKonfig = Nothing
        If _Cache.NewDKCacheDictionary.TryGetValue(datakonfigSname, dk) Then
            PostDKToWebsocket(dk, value, timestamp)
        Else
            HandleDKSendWebsocket(datakonfigSname, value, timestamp)
        End If
    End Sub

    ''' <summary>
    ''' A Nothing DK is ignored. Viewer variables are updated locally only, and every other DK is
    ''' posted over the socket by its sName.
    ''' </summary>
    Public Sub PostDKToWebsocket(ByVal dk As clsDataKonfig, ByVal value As String, Optional ByVal timestamp As String = "") Implements IWebsocketSender.PostDKToWebsocket
        If dk Is Nothing Then Return

        If dk.ViewerVariable Then
            HandleDKViewerVariable(dk, value, timestamp)
        Else
            HandleDKSendWebsocket(dk.sName, value, timestamp)
        End If

    End Sub

    ''' <summary>
    ''' Payload is "name|value", with "|time" appended only when the timestamp parses. For example,
    ''' "Pump", "1", "" becomes "Pump|1", and an unparseable timestamp is silently dropped.
    ''' </summary>
    Private Sub HandleDKSendWebsocket(ByVal dksname As String, ByVal value As String, Optional ByVal timestamp As String = "")
        Dim payload = $"{dksname}|{value}"
        Dim realTime As Date = Nothing
        If Not String.IsNullOrWhiteSpace(timestamp) AndAlso Date.TryParse(timestamp, realTime) Then
            Dim timePart As String = realTime.ToWebsocketString
            payload = $"{payload}|{timePart}"
        End If

        ' Sent without a callback id and with "d" as the value key, so no answer is awaited.
        SendWebsocketRequest(clsCacheBase.WebsocketMessageType.PostDK, payload, , "d")
        Trace.TraceInformation($"Sending {clsCacheBase.WebsocketMessageType.PostDK}: {payload}")
    End Sub
    Private Sub HandleDKViewerVariable(ByVal dk As clsDataKonfig, ByVal value As String, Optional ByVal timestamp As String = "")
        Dim realTime As Date = Nothing
        ' A missing or unparseable timestamp falls back to the current local time.
        If String.IsNullOrWhiteSpace(timestamp) OrElse Not Date.TryParse(timestamp, realTime) Then realTime = Date.Now()
        dk.lastvalueupdate = realTime
        dk.LastValue = value
    End Sub

    ''' <summary>
    ''' Always returns a list, never Nothing; it stays empty on timeout, cancellation, a missing or
    ''' wrongly typed answer, or an empty queue.
    ''' </summary>
    Public Function RequestDiagramDataAndWaitForResult(ByVal seriesDK As String, ByVal usedVonDate As Date, ByVal usedBisDate As Date, ByVal token As CancellationToken, Optional waitingInterval As Double = 60) As List(Of clsValueDate) Implements IWebsocketSender.RequestDiagramDataAndWaitForResult

        Dim cbh As clsCallBackHandler
        Dim result As New List(Of clsValueDate)

        ' The series name and date range travel on the handler so the receiving side has them when
        ' it fills ReturnValue.
        cbh = New clsCallBackHandler With {.Info = seriesDK, .UsedVonDate = usedVonDate, .UsedBisDate = usedBisDate}
        Dim callBackID = cbh.CallBackID
        _Cache.CachedCallBacks.TryAdd(cbh.CallBackID, cbh)

        'https://learn.microsoft.com/en-us/dotnet/api/system.threading.manualresetevent?view=net-8.0
        Dim ResetEvent As New ManualResetEventSlim
        Dim taskfinished = False
        Dim timedOut As Boolean = False
        Dim timeOut As Date = Date.Now.AddSeconds(waitingInterval)
        Dim resultReceivedAction As New PropertyChangedEventHandler(
            Sub(sender As Object, e As PropertyChangedEventArgs)
                If timedOut Then Return
                Try
                    ' A Nothing PropertyName would throw here; the Finally still sets the event,
                    ' so the waiting thread is released either way.
                    If e.PropertyName.Equals("ReturnValue") Then
                        taskfinished = True

                        ' The handler detaches itself and the callback entry on the first answer,
                        ' so a second ReturnValue change is not processed. The removals repeated
                        ' in Finally then find nothing to remove.
                        RemoveHandler cbh.PropertyChanged, resultReceivedAction
                        Dim tmp As clsCallBackHandler = Nothing
                        _Cache.CachedCallBacks.TryRemove(callBackID, tmp)

                        ' An emptied Info ends processing with an empty result, though the wait is
                        ' still released by Finally.
                        If String.IsNullOrWhiteSpace(cbh.Info) Then Return

                        Dim s = String.Format(SiMon_Languages.Resources.received_answer_for_request, seriesDK, cbh.CallBackID)
                        If _Debug Then _Logger.LogInfo(s)
                        Dim returnvalues = cbh.ReturnValue
                        If returnvalues Is Nothing Then Return
                        ' Only a ConcurrentQueue(Of clsValueDate) is accepted as the answer; any
                        ' other type yields an empty list.
                        If Not TypeOf returnvalues Is ConcurrentQueue(Of clsValueDate) Then
                            Return
                        End If

                        Dim mydata = CType(cbh.ReturnValue, ConcurrentQueue(Of clsValueDate))

                        If mydata Is Nothing OrElse mydata.IsEmpty Then
                            Dim s1 = String.Format(SiMon_Languages.Resources.answer_for_request_of_dk, seriesDK)
                            If _Debug Then _Logger.LogInfo(s1)
                            Return
                        End If

                        ' Copies the queue's items into result in enumeration order; the queue
                        ' itself is not drained.
                        result.AddRange(mydata)
                    End If


                Finally
                    ResetEvent.Set()
                End Try
            End Sub)



        Dim cancellationAction As New ElapsedEventHandler(
            Sub(sender As Object, e As ElapsedEventArgs)
                ' A finished answer stops the timer from reporting a timeout afterwards.
                If taskfinished Then Return
                If (token.IsCancellationRequested) Then
                    ResetEvent.Set()
                    Return
                End If

                If e.SignalTime >= timeOut Then
                    timedOut = True
                    ResetEvent.Set()
                End If
            End Sub)

        Dim cancellationTimer As New Timer(1000)

        Try
            AddHandler cancellationTimer.Elapsed, cancellationAction
            AddHandler cbh.PropertyChanged, resultReceivedAction


            ' Both ends of the range use the websocket date format, giving "dk|from|to" as the
            ' request value.
            Dim strVonDate = modCultureExtensions.ToWebsocketString(usedVonDate)
            Dim strBisdate = modCultureExtensions.ToWebsocketString(usedBisDate)

            Dim stringData = $"{seriesDK}|{strVonDate}|{strBisdate}"
            Dim s = String.Format(SiMon_Languages.Resources.request_value_for_datakonfig, seriesDK, stringData)
            If _Debug Then _Logger.LogInfo(s)
            SendWebsocketRequest(clsCacheBase.WebsocketMessageType.GetDKValue, stringData, callBackID:=callBackID, nameForValue:="value")

            cancellationTimer.Start()
            ' Waits without the token, so cancellation is noticed only by the next timer tick, up
            ' to about one second later.
            ResetEvent.Wait()

            ' The timeout is logged only when debugging is on; the caller just sees an empty list.
            If timedOut AndAlso _Debug Then
                Dim s1 = String.Format(SiMon_Languages.Resources.request_value_for_datakonfig_timed_out, seriesDK, stringData)
                _Logger.LogInfo(s1)
            End If

        Finally
            cancellationTimer.Stop()
            RemoveHandler cancellationTimer.Elapsed, cancellationAction

            RemoveHandler cbh.PropertyChanged, resultReceivedAction

            _Cache.CachedCallBacks.TryRemove(callBackID, Nothing)
        End Try
        Return result

    End Function

    Public Event InitRequestDone As EventHandler(Of clsWebsocketRequestArgs) Implements IWebsocketSender.InitRequestDone

    ''' <summary>
    ''' Raises <see cref="InitRequestDone"/>
    ''' </summary>
    ''' <param name="args"></param>
    Protected Sub OnInitRequestDone(ByVal args As clsWebsocketRequestArgs)
        ' Handlers run synchronously on the thread that raises the event.
        RaiseEvent InitRequestDone(Me, args)
    End Sub

    ''' <summary>
    ''' waitingTimeInSeconds is converted to milliseconds for clsInitRequest, for example 100
    ''' becomes 100000. A Nothing result or an unsuccessful one returns False.
    ''' </summary>
    Public Async Function SendInitRequestAndWaitForAnswerAsync(ByVal token As CancellationToken, Optional ByVal waitingTimeInSeconds As Integer = 100, Optional ByVal progress As IProgress(Of ProgressArgs) = Nothing) As Task(Of Boolean) Implements IWebsocketSender.SendInitRequestAndWaitForAnswerAsync
        Dim reqtype = Me.GetInitRequest
        Dim initRequest As New clsInitRequest(_Socket, reqtype, token, progress, waitingTimeInSeconds * 1000)

        Trace.TraceInformation("Sending init-request and waiting {0}s for answer", waitingTimeInSeconds)

        Dim result = Await initRequest.SendAndWaitForInitRequestAsync

        If result Is Nothing Then
            Trace.TraceInformation("Did not receive an answer")
            Return False
        End If

        If result.WasSuccessful Then
            Trace.TraceInformation("Received successful response")
            Dim answerItem = result.AnswerItem
            Dim latestText = result.AnswerText
            ' The event arguments are built from the answer item and text, and InitRequestDone is
            ' raised before True is returned, so subscribers finish before the caller sees the
            ' result.
            Dim wsArgs = clsWebsocketRequestArgs.GenerateRequestArgs(Me._Cache, Me._Socket, answerItem, latestText, Nothing)
            OnInitRequestDone(wsArgs)
            Return True
        Else
            Return False
        End If

    End Function

End Class
