' Connects the viewer to a host and reloads that host on request. Init records the profile in the
' shared cache and then runs three steps in order: BaseStartupRoutine, then WebsocketInitRoutine,
' and then AllgIniProcess, which builds the main XAML display. WebsocketInitRoutine builds the
' websocket handler and sender, waits for the host's init answer, loads images and finalises the
' cache. Progress messages from these steps reach SetBusy through HandleInitOperationMessage. The
' sender stored here is used later by ReloadHost and by the other part of the class.
Imports SiMon_Common
Imports SiMon_Common.Enums
Imports SiMon_Common.Interfaces
Imports SiMon_Common.Services
Imports SiMon_Classes
Imports SiMon_Common.Messages.Async
Imports SiMon_Languages

Partial Public Class ViewerControl

    ''' <summary>
    ''' Does nothing while no main display exists, because the null-conditional then yields Nothing
    ''' and there is no task to await.
    ''' </summary>
    Public Async Function RefreshXAML() As Task
        Dim updateTask = ParsedXamlContent?.ManuallyUpdateXamlContent
        If updateTask IsNot Nothing Then
            Await updateTask
        End If
    End Function

    ''' <summary>
    ''' Only a Yes answer sends the reload request; the busy overlay shown meanwhile can be
    ''' cancelled, which signals the token handed to the sender.
    ''' </summary>
    Friend Async Function ReloadHost() As Task

        Try
            Dim hostId = _Cache.LoggedInProfile.HostIdentifier

            Dim dialogResult = Await _DialogService.SendYesNoCancelRequest($"Are you sure?",
                                                                           $"Do you really want to reload current host {hostId}?",
                                                                           "reload_host_confirmation",
                                                                           YesNoCancelDialogButtonFocus.FocusOnNo,
                                                                           False,
                                                                           YesNoCancelDialogResult.None,
                                                                           DialogIconKind.Question)


            ' No, Cancel and a dismissed dialog all leave here, and the Finally block still runs,
            ' so the busy state is reset even though it was never set.
            If dialogResult.Result <> YesNoCancelDialogResult.Yes Then
                Exit Function
            End If

            'Cancel an existing token
            If _BusyCancellationTokenSource IsNot Nothing Then
                ' A reload still in progress is cancelled before its source is replaced, so
                ' BusyControl_Cancelled reaches the newest request.
                _BusyCancellationTokenSource.Cancel()
                _BusyCancellationTokenSource = Nothing
            End If

            'Create a new token
            _BusyCancellationTokenSource = New System.Threading.CancellationTokenSource

            ' The busy overlay below allows cancelling but raises no BusyNotification, so only
            ' this control shows it; its cancel button ends up in BusyControl_Cancelled and
            ' signals this token.
            Dim token = _BusyCancellationTokenSource.Token

            'show busy
            SetBusy(True, "Reloading host, please wait", True, False)

            'reload host in new Task, otherwise the busy progress will not redraw correctly
            Dim progress As IProgress(Of String) = New Progress(Of String)(Sub(message)

                                                                           End Sub)
            Dim success = False

            ' success is written inside the lambda and read only after the Await, so it holds the
            ' sender's answer when checked; the 30 goes to the sender together with the token.
            Await Task.Run(Sub()
                               success = _WebsocketSender.SendReloadHostRequestAndWaitUntilFinished(token, 30, progress)
                           End Sub)

            If success Then
                ShowToast("Reload finished")
            Else
                ShowToast("Reload failed (either time-out or cancelled)")
            End If

        Catch ex As Exception
            Logging.LogError(ex)
            ShowToast("Reload failed (either time-out or cancelled)")
        Finally
            'hide busy
            SetBusy(False, "", False, False)
        End Try

    End Function

    ''' <summary>
    ''' Any exception is logged and swallowed, so callers awaiting Init see it complete; the window
    ''' title is requested only when no step threw past its own handler.
    ''' </summary>
    Public Async Function Init(profile As clsUserProfile,
                               socket As Simon_MobileAppWebsocketVBHandler.IWebsocket,
                               Optional startupSchema As String = "",
                               Optional userXamlTag As String = "") As Task

        Try
            Dim msgAct As Action(Of Simon_MobileAppWebsocketVBHandler.ProgressArgs)
            Dim cache As clsCache
            Dim token As System.Threading.CancellationToken

            _Cache.UserName = profile.LoginName

            Logging.LogInfo("**********************************")
            Logging.LogInfo(SiMon_Languages.Resources.viewer_control_starts)
            Logging.LogInfo("**********************************")

            If Not String.IsNullOrWhiteSpace(startupSchema) Then
                StartUpParamMainSchema = startupSchema
            End If

            _Websocket = socket

            _Cache.LoggedInProfile = profile
            _Cache.UserXAMLTag = userXamlTag
            _Cache.UserName = profile.LoginName

            cache = _Cache
            ' Nothing gives the default CancellationToken, which is never cancelled, so init
            ' cannot be cancelled from here.
            token = Nothing
            msgAct = AddressOf HandleInitOperationMessage

            BaseStartupRoutine(cache)
            ' When the init request does not complete, WebsocketInitRoutine returns normally, so
            ' AllgIniProcess still runs.
            Await WebsocketInitRoutine(cache, socket, msgAct, token)
            AllgIniProcess(cache, msgAct)

            RaiseEvent SetWindowTitle(profile.DisplayName)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Stores the handler and sender on this control and in the cache before the init request, so
    ''' the later steps and the other methods of this class find them there.
    ''' </summary>
    Private Async Function WebsocketInitRoutine(cache As clsCache, socket As Simon_MobileAppWebsocketVBHandler.IWebsocket, messageAction As Action(Of Simon_MobileAppWebsocketVBHandler.ProgressArgs), token As System.Threading.CancellationToken) As Task

        Dim logger = Logging.GetGlobalViewerLogger()

        Dim wss As New clsWebsocketHandler(cache, socket, _Messenger, logger, AppSettings._DebuggerVersion, True)
        Dim senderInstance As clsWebsocketSender = DirectCast(wss.Sender, clsWebsocketSender)
        _WebsocketHandler = wss
        AddHandler wss.HostVersionReceived, AddressOf WebSocketHandler_HostVersionReceived
        _WebsocketSender = senderInstance
        cache.WebsocketHandler = wss
        cache.WebsocketSender = senderInstance

        InitWebsocketStatusControl(socket)
        InitCurrentCultureControl()

        ' Progress(Of T) posts each report to the synchronisation context captured here on the UI
        ' thread, so reports from the sender reach SetBusy on that thread; the direct Invoke calls
        ' below run synchronously instead.
        Dim progress As IProgress(Of Simon_MobileAppWebsocketVBHandler.ProgressArgs) = New Progress(Of Simon_MobileAppWebsocketVBHandler.ProgressArgs)(messageAction)

        messageAction.Invoke(Simon_MobileAppWebsocketVBHandler.ProgressArgs.InfoMessage(SiMon_Languages.Resources.load_cache))

        ' On a false result the host log control, the image sync and the cache finalisation are
        ' all skipped.
        Dim complete = Await senderInstance.SendInitRequestAndWaitForAnswerAsync(token, 120, progress)

        If Not complete Then
            Logging.LogInfo(SiMon_Languages.Resources.Init_request_not_complete)
            Exit Function
        End If

        InitialiseHostLogControl(cache, senderInstance, logger)

        messageAction.Invoke(Simon_MobileAppWebsocketVBHandler.ProgressArgs.InfoMessage(SiMon_Languages.Resources.load_images))

        Await cache.SynchronizeCachedImages(token)

        'Finalisze init and startup
        messageAction.Invoke(Simon_MobileAppWebsocketVBHandler.ProgressArgs.InfoMessage(SiMon_Languages.Resources.load_cache))

        cache.StartupFunction()

        cache.OrderCache()
    End Function

    ''' <summary>
    ''' Each init progress message shows as a non-cancellable busy overlay that is also raised as
    ''' BusyNotification; AllgIniProcess clears it at the end.
    ''' </summary>
    Private Sub HandleInitOperationMessage(args As Simon_MobileAppWebsocketVBHandler.ProgressArgs)
        SetBusy(True, args.Message, showGlobalBusy:=True)
    End Sub

End Class
