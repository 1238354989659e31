' Shows a host's XAML schemas in a WPF control and exposes its state to bindings. The constructor
' fixes the culture and creates the cache, and Init in the other part of the class connects the
' websocket. Every bindable property raises PropertyChanged through RaisePropertyChanged. Toasts
' from any source go through ShowToast into the push data point's LastValue, whose change handler
' shows them on the UI thread, while busy requests go through SetBusy. Keys and the Friend methods
' forward to the main XamlDisplay, and CleanUp removes the handlers and subscriptions added during
' Init.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports CommunityToolkit.Mvvm.Messaging
Imports SiMon_Common.Interfaces
Imports SiMon_Common.Interfaces.Services
Imports SiMon_Common.Messages
Imports SiMon_Common.Messages.Async
Imports SiMon_Common.Services
Imports SiMon_Classes
Imports PelroVan.WPF
Imports PelroVan.WPF.Controls
Imports PelroVan.WPF.Services
Imports PelroVan.WPF.ViewModels
Imports PelroVan.WPF.Views
Imports SiMon_Languages

Public Class ViewerControl
    Inherits UserControl
    Implements INotifyPropertyChanged

    'business logic
    Private ReadOnly _Cache As clsCache
    Private ReadOnly _DialogService As ISimonDialogService

    Private ReadOnly _Messenger As IMessenger

    ''' <summary>
    ''' These stay Nothing until Init creates them; RefreshDKValues calls the sender without a
    ''' check, so it needs Init to have passed the websocket step.
    ''' </summary>
    Private _WebsocketHandler As clsWebsocketHandler
    Private _WebsocketSender As clsWebsocketSender
    Private _Websocket As Simon_MobileAppWebsocketVBHandler.IWebsocket

    ''' <summary>
    ''' Holds one source per reload; each new reload cancels and replaces it, and the busy control's
    ''' cancel button cancels it.
    ''' </summary>
    Private _BusyCancellationTokenSource As System.Threading.CancellationTokenSource

    Private _StartupSchema As String
    Private _UserXamlTag As String

    Public Event WantsToQuit As EventHandler
    Public Event SetWindowTitle(requestedTitle As String)
    Public Event BusyNotification(busyValue As Boolean, busyMessage As String)
    Public Event SiMonAlert(message As String)

    ''' <summary>
    ''' Set only after AllgIniProcess has assigned the main display; RefreshXAMLfromHost checks it,
    ''' so F5 does nothing during startup.
    ''' </summary>
    Private _IsLoadingRoutingDone As Boolean
    Private _StartUpHostLogCount As Integer

    Private _ParsedXamlContent As XamlDisplay
    Private _ParsedXamlPreview As XamlDisplay
    Private _WebsocketStatusControl As WebsocketStatusView
    Private _CultureControl As CurrentCultureView

    Private _ParsedXamlPreviewBrush As System.Windows.Media.VisualBrush
    Private _IsBusy As Boolean
    Private _BusyMessage As String
    Private _AllowBusyCancel As Boolean

    Private _IsConnected As Boolean
    Private _ReadableConnectionStatus As String = ""

    Private _ShowHostLogControl As Boolean
    Private _HostLogControl As HostLogControl

    Private _ConnectionToolTipText As String
    Private _IsConnectionToolTipVisible As Boolean

    ''' <summary>
    ''' The messenger comes from the dialog service, so messages sent on it reach the handlers that
    ''' AddMessageHandler registers here.
    ''' </summary>
    Public Sub New(dialogService As ISimonDialogService, Optional culture As Globalization.CultureInfo = Nothing)

        ' SetCulture must be done before any GUI is generated
        SetCulture(culture)

        InitializeComponent()

        Dim dispatcherService = New WindowsDispatcherService
        _Cache = New clsCache(dispatcherService, False, 1000)
        _DialogService = dialogService
        _Messenger = dialogService.GetMessenger()

        ' The keys of Control_PreviewKeyDown reach the viewer once it holds the keyboard focus.
        AddHandler Loaded, Sub(sender, e) Focus()
    End Sub


    ''' <summary>
    ''' A Nothing argument falls back to the current culture for the control's Language and the
    ''' resource lookups; for example, Nothing on a thread running de-DE gives Language de-DE.
    ''' </summary>
    Private Sub SetCulture(Optional culture As Globalization.CultureInfo = Nothing)
        Dim effectiveCulture As Globalization.CultureInfo

        If culture Is Nothing Then
            effectiveCulture = Globalization.CultureInfo.CurrentCulture
        Else
            effectiveCulture = culture
        End If

        ' This sets the always running thread to the new values. Attention, the language setting in the MainWindow (XAML) only works for XAML content
        ILocalisationService.SetThreadCulture(culture)

        ' This will update the language property for the UI control
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(effectiveCulture.Name)

        ' Sets the culture used to look up the SiMon_Languages strings that later log lines and
        ' messages read.
        SiMon_Languages.Resources.Culture = effectiveCulture
    End Sub

    Public Property IsLoadingRoutingDone As Boolean
        Get
            Return _IsLoadingRoutingDone
        End Get
        Set(value As Boolean)
            _IsLoadingRoutingDone = value
        End Set
    End Property

    ''' <summary>
    ''' The StartUpParam properties write straight into the cache or the settings, raise no
    ''' PropertyChanged and trace each new value.
    ''' </summary>
    Public Property StartUpParamTargetIP As String
        Get
            Return _Cache.AutoConnect
        End Get
        Set(value As String)
            _Cache.AutoConnect = value
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, NameOf(_Cache.AutoConnect), value))
        End Set
    End Property

    ''' <summary>
    ''' Init overwrites this only with a non-blank argument, and CheckForCorrectStartupSchema runs
    ''' on it before the main display reads it.
    ''' </summary>
    Public Property StartUpParamMainSchema As String
        Get
            Return _Cache.StartUpSchema
        End Get
        Set(value As String)
            _Cache.StartUpSchema = value
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, NameOf(_Cache.StartUpSchema), value))
        End Set
    End Property

    ''' <summary>
    ''' Writes the shared AppSettings flag, which Init passes to the websocket handler and to the
    ''' main XamlDisplay, so it must be set before Init to reach them.
    ''' </summary>
    Public Property StartUpParamDebug As Boolean
        Get
            Return AppSettings._DebuggerVersion
        End Get
        Set(value As Boolean)
            AppSettings._DebuggerVersion = value
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, NameOf(AppSettings._DebuggerVersion), AppSettings._DebuggerVersion))
        End Set
    End Property

    Public Property StartUpHostLogLimit As Integer
        Get
            Return _Cache.HostLogLimit
        End Get
        Set(value As Integer)
            _Cache.HostLogLimit = value
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, NameOf(_Cache.HostLogLimit), value))
        End Set
    End Property

    ''' <summary>
    ''' Like the properties below, the setter raises PropertyChanged so that bindings pick up the
    ''' change, and it does so even when the value is unchanged.
    ''' </summary>
    Public Property ParsedXamlContent As XamlDisplay
        Get
            Return _ParsedXamlContent
        End Get
        Set(value As XamlDisplay)
            _ParsedXamlContent = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property ParsedXamlPreview As XamlDisplay
        Get
            Return _ParsedXamlPreview
        End Get
        Set(value As XamlDisplay)
            _ParsedXamlPreview = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property WebsocketStatusControl As WebsocketStatusView
        Get
            Return _WebsocketStatusControl
        End Get
        Set(value As WebsocketStatusView)
            _WebsocketStatusControl = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property CultureControl As CurrentCultureView
        Get
            Return _CultureControl
        End Get
        Set(value As CurrentCultureView)
            _CultureControl = value
            RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' The VisualBrush is created over the main display in AllgIniProcess, so it paints that
    ''' display's current look wherever it is bound.
    ''' </summary>
    Public Property ParsedXamlPreviewBrush As System.Windows.Media.VisualBrush
        Get
            Return _ParsedXamlPreviewBrush
        End Get
        Set(value As System.Windows.Media.VisualBrush)
            _ParsedXamlPreviewBrush = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            _IsBusy = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property BusyMessage As String
        Get
            Return _BusyMessage
        End Get
        Set(value As String)
            _BusyMessage = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property AllowBusyCancel As Boolean
        Get
            Return _AllowBusyCancel
        End Get
        Set(value As Boolean)
            _AllowBusyCancel = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property IsConnected As Boolean
        Get
            Return _IsConnected
        End Get
        Set(value As Boolean)
            _IsConnected = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property ReadableConnectionStatus As String
        Get
            Return _ReadableConnectionStatus
        End Get
        Set(value As String)
            _ReadableConnectionStatus = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property ShowHostLogControl As Boolean
        Get
            Return _ShowHostLogControl
        End Get
        Set(value As Boolean)
            _ShowHostLogControl = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property HostLogControl As HostLogControl
        Get
            Return _HostLogControl
        End Get
        Set(value As HostLogControl)
            _HostLogControl = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property ConnectionToolTipText As String
        Get
            Return (_ConnectionToolTipText)
        End Get
        Set(value As String)
            _ConnectionToolTipText = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property IsConnectionToolTipVisible As Boolean
        Get
            Return _IsConnectionToolTipVisible
        End Get
        Set(value As Boolean)
            _IsConnectionToolTipVisible = value
            RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Does nothing before the main display exists.
    ''' </summary>
    Public Sub ShowDebug(ownerWindow As Window)
        If ParsedXamlContent IsNot Nothing Then
            ParsedXamlContent.ShowDebug(ownerWindow)
        End If
    End Sub

    Public Sub ToggleHostLogControl()
        ShowHostLogControl = Not ShowHostLogControl
    End Sub

    ''' <summary>
    ''' Sends a readDK request through the sender, so Init must have run first.
    ''' </summary>
    Public Sub RefreshDKValues()
        _WebsocketSender.SendWebsocketRequest(clsCacheBase.WebsocketMessageType.readDK, "", "", "value", Nothing)
    End Sub

    ''' <summary>
    ''' Ignored until startup has built the main display. After requesting the schemas it writes the
    ''' push data point's LastValue, the same route ShowToast uses.
    ''' </summary>
    Friend Sub RefreshXAMLfromHost()

        Try
            If Not _IsLoadingRoutingDone Then
                Exit Sub
            End If

            _WebsocketSender.RequestXamls()

            _Cache.xNetDKPush.LastValue = SiMon_Languages.Resources.xaml_files_requested

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels the token of the running reload. The null-conditional makes this a no-op before the
    ''' first reload, and the source is left in place, so a second cancel changes nothing.
    ''' </summary>
    Private Sub BusyControl_Cancelled(sender As Object, e As EventArgs)
        _BusyCancellationTokenSource?.Cancel()
    End Sub

    ''' <summary>
    ''' The viewer's functions that have no button: F5 requests the schemas from the host again,
    ''' Ctrl+F5 reloads the host, F8 lists the cached schemas and Ctrl+F8 clears them, F9 shows or
    ''' hides the XAML issue bar, F11 shows the data points and F12 the XAML of the shown schema.
    ''' </summary>
    Private Async Sub Control_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim ownerWindow As Window = Window.GetWindow(Me)
        ' This is a bit test, so Ctrl together with Shift or Alt still counts: Control plus Shift,
        ' And Control, gives Control.
        Dim withCtrl As Boolean = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control
        Select Case e.Key
            Case Key.F5
                ' Handled is set before any Await, because the routed event moves on as soon as
                ' this async handler yields; setting it afterwards would not stop the key.
                e.Handled = True
                If withCtrl Then
                    Await ReloadHost()
                Else
                    RefreshXAMLfromHost()
                End If
            Case Key.F8
                e.Handled = True
                If withCtrl Then
                    ClearCachedSchemas()
                Else
                    ShowCachedSchemas(ownerWindow)
                End If
            Case Key.F9
                e.Handled = True
                ToggleXamlIssueBar()
            Case Key.F11
                e.Handled = True
                ShowDKs(ownerWindow)
            Case Key.F12
                e.Handled = True
                ShowXamlCode(ownerWindow)
        End Select
    End Sub

    Public Function GetCurrentUserProfile() As clsUserProfile
        Return _Cache.LoggedInProfile
    End Function


    Public Function GetSocket() As Simon_MobileAppWebsocketVBHandler.IWebsocket
        Return _Websocket
    End Function

    Public Function GetUserXAMLTag() As String
        Return _Cache.UserXAMLTag
    End Function

    ''' <summary>
    ''' This method and the next four do nothing before the main display exists, and they log any
    ''' error from the display rather than passing it on.
    ''' </summary>
    Friend Sub ShowXamlCode(ownerWindow As Window)
        Try
            If ParsedXamlContent Is Nothing Then
                Exit Sub
            End If

            ParsedXamlContent.ShowLatestXamlCode(ownerWindow)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Friend Sub ShowDKs(ownerWindow As Window)
        Try
            If ParsedXamlContent Is Nothing Then
                Exit Sub
            End If

            ParsedXamlContent.ShowDKsInViewer(ownerWindow)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Friend Sub ShowCachedSchemas(ownerWindow As Window)
        Try
            If ParsedXamlContent Is Nothing Then
                Exit Sub
            End If

            ParsedXamlContent.ShowCachedSchemaInfo(ownerWindow)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Friend Sub ClearCachedSchemas()
        Try
            If ParsedXamlContent Is Nothing Then
                Exit Sub
            End If

            ParsedXamlContent.ClearCachedSchemas()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Friend Sub ToggleXamlIssueBar()
        Try
            If ParsedXamlContent Is Nothing Then
                Exit Sub
            End If

            ' Flips the display's issue bar flag, so each F9 press alternates between shown and
            ' hidden.
            ParsedXamlContent.ShowExceptionNotification = Not ParsedXamlContent.ShowExceptionNotification
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the handlers on the status control and on the main display, then the data point
    ''' subscriptions and the messenger registrations, and finally detaches from the socket and
    ''' closes it. Each part is checked for Nothing first, and ParsedXamlContent is cleared through
    ''' the property so that bindings drop the display.
    ''' </summary>
    Public Sub CleanUp()

        If WebsocketStatusControl IsNot Nothing Then
            RemoveHandler WebsocketStatusControl.ShowMoreInformation, AddressOf WebsocketStatusView_ShowMoreInformation
            WebsocketStatusControl.CleanUp()
        End If

        If CultureControl IsNot Nothing Then
            CultureControl.CleanUp()
        End If

        If ParsedXamlContent IsNot Nothing Then
            RemoveHandler ParsedXamlContent.NavigationToSchema, AddressOf NavigationEventHandler
            RemoveHandler ParsedXamlContent.WantsToClose, AddressOf XamlControlWantsToCloseHandler
            ParsedXamlContent.CleanUp()

            ParsedXamlContent = Nothing
        End If
        UnsubscribeFromSystemDKs()
        RemoveMessageHandler()


        If _Websocket IsNot Nothing Then
            RemoveHandler _Websocket.ConnectionInformationAsEnumChanged, AddressOf Websocket_ConnectionInformationAsEnumChanged
            _Websocket.ManuallyClose()
        End If

    End Sub

    ''' <summary>
    ''' Gives the cache its encryption helper, built from clsCacheBase's password and salt
    ''' constants; a failure is logged and startup goes on.
    ''' </summary>
    Private Sub BaseStartupRoutine(cache As clsCache)
        Try
            If cache IsNot Nothing Then
                cache.xNetAES = New CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after WebsocketInitRoutine. The host version is requested first and answered later
    ''' through HostVersionReceived. The data point and messenger handlers are attached before the
    ''' main display is built. The Finally block ends the startup busy overlay even after an error.
    ''' </summary>
    Private Sub AllgIniProcess(cache As clsCache, messageAction As Action(Of Simon_MobileAppWebsocketVBHandler.ProgressArgs))

        Try

            _WebsocketSender.RequestHostVersion()

            messageAction.Invoke(Simon_MobileAppWebsocketVBHandler.ProgressArgs.InfoMessage(SiMon_Languages.Resources.loading_ui))

            'Add handling of DK pushing update
            SubscribeToSystemDKs()

            AddMessageHandler()

            'startup schema
            cache.CheckForGlobalResources()
            cache.CheckForCorrectStartupSchema()

            ' The assignment below goes through the property so that the binding updates.
            Dim mainDisplay As New XamlDisplay(cache, cache.StartUpSchema, Nothing, True, False, _DialogService,
                                                      Nothing, AppSettings._DebuggerVersion, False, Nothing, False)
            ParsedXamlContent = mainDisplay
            ParsedXamlPreviewBrush = New System.Windows.Media.VisualBrush(mainDisplay)

            ' Set only after the display is assigned, so F5 refreshes only once the display
            ' exists.
            IsLoadingRoutingDone = True

            ' CleanUp removes both handlers again using the same method references.
            AddHandler mainDisplay.NavigationToSchema, AddressOf NavigationEventHandler
            AddHandler mainDisplay.WantsToClose, AddressOf XamlControlWantsToCloseHandler

        Catch ex As Exception
            Logging.LogError(ex)
        Finally
            SetBusy(False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the log view with its own push service. Closing the view only hides it through
    ''' ShowHostLogControl, so ToggleHostLogControl brings back the same instance.
    ''' </summary>
    Private Sub InitialiseHostLogControl(cache As clsCache, websocketSender As Simon_MobileAppWebsocketVBHandler.IWebsocketSender, logger As SiMon_Classes.ILogger)
        Dim dataKonfigPushService As DataKonfigPushService = New DataKonfigPushService(cache, websocketSender, logger)
        Dim newHostLogControl As HostLogControl = New HostLogControl(cache, dataKonfigPushService)
        newHostLogControl.Background = Brushes.White
        newHostLogControl.HasCloseButton = True
        AddHandler newHostLogControl.WantsToClose, Sub(sender, e)
                                                           Me.ShowHostLogControl = False
                                                       End Sub
        Me.HostLogControl = newHostLogControl
    End Sub

    ''' <summary>
    ''' The tooltip starts from the socket's current connection state and then follows it through
    ''' the ConnectionInformationAsEnumChanged handler, which CleanUp removes.
    ''' </summary>
    Private Sub InitWebsocketStatusControl(socket As Simon_MobileAppWebsocketVBHandler.IWebsocket)
        Dim vm = New WebsocketStatusViewModel(socket)
        Dim control = New WebsocketStatusView(vm, _Messenger)
        AddHandler control.ShowMoreInformation, AddressOf WebsocketStatusView_ShowMoreInformation
        Me.WebsocketStatusControl = control
        ConnectionToolTipText = socket.ConnectionInformationEnumValue.GetEnumDescription()
        AddHandler socket.ConnectionInformationAsEnumChanged, AddressOf Websocket_ConnectionInformationAsEnumChanged
    End Sub

    Private Sub InitCurrentCultureControl()
        Dim vm = New CurrentCultureViewModel
        Dim control = New CurrentCultureView(vm)
        Me.CultureControl = control
    End Sub

    Private Sub NavigationEventHandler(sender As Object, e As ChangeXamlEventArgs)
    End Sub

    ''' <summary>
    ''' A close request from the main display is passed on as WantsToQuit, with this control as
    ''' sender.
    ''' </summary>
    Private Sub XamlControlWantsToCloseHandler(sender As Object, e As EventArgs)
        RaiseEvent WantsToQuit(Me, e)
    End Sub

    ''' <summary>
    ''' A data point that is Nothing is skipped here, and UnsubscribeFromSystemDKs removes the same
    ''' handlers with the same checks.
    ''' </summary>
    Private Sub SubscribeToSystemDKs()
        If _Cache.xNetDKPush IsNot Nothing Then
            AddHandler _Cache.xNetDKPush.PropertyChanged, AddressOf xNetDKPush_PropertyChangedHandler
        End If

        If _Cache.xNetDKSiMonAlert IsNot Nothing Then
            AddHandler _Cache.xNetDKSiMonAlert.ValueChanged, AddressOf xNetDKSiMonAlert_ValueChangedHandler
        End If

    End Sub


    Private Sub UnsubscribeFromSystemDKs()
        If _Cache.xNetDKPush IsNot Nothing Then
            RemoveHandler _Cache.xNetDKPush.PropertyChanged, AddressOf xNetDKPush_PropertyChangedHandler
        End If

        If _Cache.xNetDKSiMonAlert IsNot Nothing Then
            RemoveHandler _Cache.xNetDKSiMonAlert.ValueChanged, AddressOf xNetDKSiMonAlert_ValueChangedHandler
        End If

    End Sub


    ''' <summary>
    ''' Reacts only to the exact, case-sensitive property name lastvalueupdate. A blank value raises
    ''' no alert, and SiMonAlert is raised on the thread that raised ValueChanged.
    ''' </summary>
    Private Sub xNetDKSiMonAlert_ValueChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If String.Equals(e.PropertyName, "lastvalueupdate") AndAlso sender IsNot Nothing AndAlso TypeOf sender Is clsDataKonfig Then
            Dim newValue As String = CType(sender, clsDataKonfig).LastValue
            If Not String.IsNullOrWhiteSpace(newValue) Then
                RaiseEvent SiMonAlert(newValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a LastValue change with a non-blank value shows a toast, and the name check is
    ''' case-sensitive.
    ''' </summary>
    Private Sub xNetDKPush_PropertyChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If String.Equals(e.PropertyName, "LastValue") AndAlso sender IsNot Nothing AndAlso TypeOf sender Is clsDataKonfig Then
            Dim newValue As String = CType(sender, clsDataKonfig).LastValue
            If Not String.IsNullOrWhiteSpace(newValue) Then
                ' Hiding first makes the visibility change fire again, so a new message shows even
                ' while a toast is already visible. A value the host pushes arrives on the
                ' websocket's thread, so the toast is set on the control's own.
                Dispatcher.InvokeAsync(Sub()
                                           Status_ToastControl.IsToastVisible = False
                                           Status_ToastControl.ToastMessage = newValue
                                           Status_ToastControl.IsToastVisible = True
                                       End Sub)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Local messages take the same route as values pushed by the host: they write LastValue of the
    ''' push data point, whose change handler shows the toast. Blank messages are dropped. For
    ''' example, a successful reload sets it to Reload finished.
    ''' </summary>
    Private Sub ShowToast(message As String)
        If Not String.IsNullOrWhiteSpace(message) Then
            _Cache.xNetDKPush.LastValue = message
        End If
    End Sub

    ''' <summary>
    ''' AllowBusyCancel is always overwritten, so a call without allowCancel turns cancelling off.
    ''' When turning busy on, the message is set before IsBusy; when turning it off, IsBusy is
    ''' cleared first. This way the visible overlay does not show stale or empty text.
    ''' </summary>
    Private Sub SetBusy(busyValue As Boolean,
                        Optional busyMessage As String = "",
                        Optional allowCancel As Boolean = False,
                        Optional showGlobalBusy As Boolean = True)

        AllowBusyCancel = allowCancel

        If busyValue Then
            BusyMessage = busyMessage
            IsBusy = busyValue
        Else
            IsBusy = busyValue
            BusyMessage = busyMessage
        End If

        If showGlobalBusy Then
            RaiseEvent BusyNotification(busyValue, busyMessage)
        End If

    End Sub


    ''' <summary>
    ''' Any reply other than exactly 1.0.0 shows the warning with the received version appended; for
    ''' example, both 1.0 and 1.0.1 warn.
    ''' </summary>
    Private Sub WebSocketHandler_HostVersionReceived(hostVersion As String)

        If hostVersion <> "1.0.0" Then
            ' Messagebox ausgeben
            MessageBox.Show(SiMon_Languages.Resources.incompatible_version + hostVersion, SiMon_Languages.Resources.version_conflict, MessageBoxButton.OK, MessageBoxImage.Warning, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
        End If
    End Sub

    Private Sub Websocket_ConnectionInformationAsEnumChanged(sender As Object, e As Simon_MobileAppWebsocketVBHandler.enumConnectionInformation)
        ConnectionToolTipText = e.GetEnumDescription()
    End Sub


    Private Sub WebsocketStatusView_ShowMoreInformation(sender As Object, e As EventArgs)
        IsConnectionToolTipVisible = True
    End Sub

    ''' <summary>
    ''' The toolkit messengers throw when a recipient registers the same message type twice, so each
    ''' call needs a RemoveMessageHandler before the next one.
    ''' </summary>
    Private Sub AddMessageHandler()
        If _Messenger IsNot Nothing Then
            _Messenger.Register(Of ToastMessage)(Me, AddressOf HandleToastMessage)
            _Messenger.Register(Of BusyMessage)(Me, AddressOf HandleBusyMessage)
        End If
    End Sub

    Private Sub RemoveMessageHandler()
        If _Messenger IsNot Nothing Then
            _Messenger.Unregister(Of ToastMessage)(Me)
            _Messenger.Unregister(Of BusyMessage)(Me)
        End If
    End Sub

    Private Sub HandleToastMessage(receiver As Object, message As ToastMessage)
        ShowToast(message.Message)
    End Sub

    ''' <summary>
    ''' Busy requests from the messenger cannot be cancelled, and each one is also raised as
    ''' BusyNotification.
    ''' </summary>
    Private Sub HandleBusyMessage(receiver As Object, message As BusyMessage)
        SetBusy(message.IsBusy, message.Message, showGlobalBusy:=True)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so setters call this without
    ''' arguments.
    ''' </summary>
    Private Sub RaisePropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Sub doDebugNorsano()

    End Sub

    Private counterType As Integer = 1
End Class
