' A WPF control that asks its host to open a target schema in a new window when it is clicked,
' tapped or touched. Its dependency properties hold the configuration, and each input handler
' reads them fresh to build login data plus event arguments, then raises sbOpenSchemaInNewWindow.
' The login data carries RaiseUnsuccessfulLogin as a callback, so a failed login started elsewhere
' comes back out of this control as sbLoginUnsuccessful. Ctrl+click shows the settings instead of
' opening anything. RaiseOpenSchemaInNewWindow is a second route that takes ready-made arguments
' from the sender's Tag and raises the event only after an awaited login check passes.
Imports System.Diagnostics.Tracing
Imports System.Runtime.Remoting.Contexts
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports ICSharpCode.AvalonEdit.Search.SearchPanel
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes
Imports PelroVan
Imports PelroVan.clsSIMONXMLHandlingBase
Imports SiMon_DataAccess
Imports SiMon_ViewerLibrary.Localization

Public Class simonPopout
    Inherits SimonControlBase

    ''' <summary>
    ''' Schema name passed as the first argument of every OpenSchemaInNewWindowEventArgs built here,
    ''' and shown by ShowControlInfo.
    ''' </summary>
    Public Shared ReadOnly TargetSchemaNameProperty As DependencyProperty =
        DependencyProperty.Register("TargetSchemaName", GetType(String), GetType(simonPopout),
        New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetSchemaNameChanged)))

    ''' <summary>
    ''' In the shown code this value is only read by ShowControlInfo; no open request carries it.
    ''' </summary>
    Public Shared ReadOnly TargetGridProperty As DependencyProperty =
        DependencyProperty.Register("TargetGrid", GetType(String), GetType(simonPopout),
        New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetGridChanged)))

    ''' <summary>
    ''' Pipe-separated list, split on each open request: "A|B" becomes {"A","B"}, and the default ""
    ''' becomes a one-element array holding an empty string, not an empty array.
    ''' </summary>
    Public Shared ReadOnly ReplaceTagProperty As DependencyProperty =
        DependencyProperty.Register("ReplaceTag", GetType(String), GetType(simonPopout),
        New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ReplaceTagChanged)))

    ''' <summary>
    ''' Passed unchanged into clsSiMonLoginData on every open request.
    ''' </summary>
    Public Shared ReadOnly LoginNamesProperty As DependencyProperty =
        DependencyProperty.Register("LoginNames", GetType(String), GetType(simonPopout),
        New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf LoginNamesChanged)))

    ''' <summary>
    ''' Integer flag, default 0, forwarded into clsSiMonLoginData together with LoginNames.
    ''' </summary>
    Public Shared ReadOnly DisplayInputProperty As DependencyProperty =
        DependencyProperty.Register("DisplayInput", GetType(Integer), GetType(simonPopout),
        New FrameworkPropertyMetadata(0,
            FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf DisplayInputChanged)))

    ''' <summary>
    ''' Registered under the name "Quit", while the CLR wrapper below is named QuitValue.
    ''' </summary>
    Public Shared ReadOnly QuitProperty As DependencyProperty =
        DependencyProperty.Register("Quit", GetType(String), GetType(simonPopout),
        New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf QuitChanged)))

    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty =
        DependencyProperty.Register("DoActivityLog", GetType(Integer), GetType(simonPopout),
        New FrameworkPropertyMetadata(0,
            FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf DoActivityLogChanged)))

    ''' <summary>
    ''' Shared by all instances; AdvanceButtonClickHandlerEntryTime adds this one second to the
    ''' current time.
    ''' </summary>
    Friend Shared ReadOnly _TimeoutForButtonHandlerEvents As TimeSpan = New TimeSpan(days:=0, hours:=0, minutes:=0, seconds:=1)

    Public Sub New()
        InitializeComponent()

    End Sub

    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Raised by mouse click, stylus tap, touch up and RaiseOpenSchemaInNewWindow.
    ''' </summary>
    Public Event sbOpenSchemaInNewWindow As EventHandler(Of OpenSchemaInNewWindowEventArgs)
    ''' <summary>
    ''' Raised only through RaiseUnsuccessfulLogin, which the login data holds as a callback.
    ''' </summary>
    Public Event sbLoginUnsuccessful(userInput As String)

    Private m_TargetSchemaName As String
    Private m_TargetGrid As String
    Private m_DoActivityLog As Integer

    Public Property TargetSchemaName As String

        Get
            Return DirectCast(GetValue(TargetSchemaNameProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TargetSchemaNameProperty, value)
        End Set
    End Property

    Private Shared Sub TargetSchemaNameChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property TargetGrid As String

        Get
            Return DirectCast(GetValue(TargetGridProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TargetGridProperty, value)
        End Set
    End Property

    Private Shared Sub TargetGridChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property ReplaceTag As String


        Get
            Return DirectCast(GetValue(ReplaceTagProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(ReplaceTagProperty, value)
        End Set
    End Property

    Private Shared Sub ReplaceTagChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property LoginNames As String


        Get
            Return DirectCast(GetValue(LoginNamesProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(LoginNamesProperty, value)
        End Set
    End Property

    Private Shared Sub LoginNamesChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property DisplayInput As Integer

        Get
            Return DirectCast(GetValue(DisplayInputProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(DisplayInputProperty, value)
        End Set
    End Property

    Private Shared Sub DisplayInputChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property QuitValue As String


        Get
            Return DirectCast(GetValue(QuitProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(QuitProperty, value)
        End Set
    End Property

    Private Shared Sub QuitChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property DoActivityLog As Integer

        Get
            Return DirectCast(GetValue(DoActivityLogProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property

    Private Shared Sub DoActivityLogChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Writes one activity-log line naming who opened which schema. A temporary user takes priority
    ''' over the normal user. For example, TempUserName "None", UserName "op1", schema "Main", with
    ''' a failed login attempt, gives "U: op1 TargetSchema: Main Log: Login attempt failed".
    ''' </summary>
    Public Sub DoActivityLogSiMonButton(schemaName As String, wasLoginAttempt As Boolean, loginFailed As Boolean)
        'wenn als Autostart ausgeführt dann anderer Log Text!
        Dim loginSuffix As String = ""
        ' loginFailed is only looked at when a login was attempted; otherwise no suffix is added.
        If wasLoginAttempt Then
            If loginFailed Then
                loginSuffix = " Log: Login attempt failed"
            Else
                loginSuffix = " Log: Login attempt succeeded"
            End If
        End If

        ' "None" marks an absent user name; when both names are "None", the line is logged as an
        ' autostart.
        If CacheInstance.TempUserName = "None" Then
            If CacheInstance.UserName = "None" Then
                CacheInstance.DoActivityLog("U: " & "Autostart TargetSchema: " & schemaName & loginSuffix, "")
            Else
                CacheInstance.DoActivityLog("U: " & CacheInstance.UserName & " TargetSchema: " & schemaName & loginSuffix, "")
            End If
        Else
            CacheInstance.DoActivityLog("TempU: " & CacheInstance.TempUserName & " TargetSchema: " & schemaName & loginSuffix, "")
        End If
    End Sub

    ''' <summary>
    ''' The modifier check comes first, so a Ctrl+click never raises an open request.
    ''' </summary>
    Private Sub Control_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

        ' Ctrl+click shows the control's settings, as on the other simon controls.
        If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
            ShowControlInfo()
            e.Handled = True
            Return
        End If

        ' Built on every click, so later changes to LoginNames or DisplayInput take effect on the
        ' next click without any change callback.
        Dim li As New clsSiMonLoginData(Me.LoginNames, CacheInstance, DialogService, Me.DisplayInput, AddressOf RaiseUnsuccessfulLogin)
        Dim e2 As New OpenSchemaInNewWindowEventArgs(Me.TargetSchemaName, Me.ReplaceTag.Split("|"), False, li)

        RaiseEvent sbOpenSchemaInNewWindow(Me, e2)
        ' Marks the click handled so it does not bubble further up the visual tree.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Only the Tap system gesture opens the schema; other stylus gestures are ignored, and the
    ''' event is not marked handled.
    ''' </summary>
    Private Sub userControl_StylusSystemGesture(sender As Object, e As StylusSystemGestureEventArgs)
        If e.SystemGesture = SystemGesture.Tap Then
            Dim li As New clsSiMonLoginData(Me.LoginNames, CacheInstance, DialogService, Me.DisplayInput, AddressOf RaiseUnsuccessfulLogin)
            Dim e2 As New OpenSchemaInNewWindowEventArgs(Me.TargetSchemaName, Me.ReplaceTag.Split("|"), False, li)

            RaiseEvent sbOpenSchemaInNewWindow(Me, e2)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the mouse path, this has no Ctrl check and does not mark the event handled; it raises
    ''' on every touch release.
    ''' </summary>
    Private Sub userControl_TouchUp(sender As Object, e As TouchEventArgs)

        Dim li As New clsSiMonLoginData(Me.LoginNames, CacheInstance, DialogService, Me.DisplayInput, AddressOf RaiseUnsuccessfulLogin)
        Dim e2 As New OpenSchemaInNewWindowEventArgs(Me.TargetSchemaName, Me.ReplaceTag.Split("|"), False, li)

        RaiseEvent sbOpenSchemaInNewWindow(Me, e2)
    End Sub

    Private ReadOnly _Semaphore As New SemaphoreSlim(1, 1)
    Private _NextAllowedEntryTime As DateTime

    ''' <summary>
    ''' Pushes the next allowed entry time one second into the future.
    ''' </summary>
    Private Sub AdvanceButtonClickHandlerEntryTime()
        _NextAllowedEntryTime = Date.Now.Add(_TimeoutForButtonHandlerEvents)
    End Sub

    ''' <summary>
    ''' True up to and including the stored moment: if advanced at time t, this returns True until t
    ''' plus one second and False afterwards.
    ''' </summary>
    Private Function IsATimeoutStillActive() As Boolean
        Return Date.Now <= _NextAllowedEntryTime
    End Function

    ''' <summary>
    ''' Builds three lines: target schema, grid and replace tag. It then converts the current mouse
    ''' position from control coordinates to screen coordinates, so the info appears at the pointer.
    ''' </summary>
    Private Sub ShowControlInfo()
        Dim infoText As String = ""
        infoText = "TargetSchema: " & Me.TargetSchemaName
        infoText = infoText & Environment.NewLine & "TargetGrid: " & Me.TargetGrid
        infoText = infoText & Environment.NewLine & "ReplaceTag: " & Me.ReplaceTag
        Dim newPos As Point = Me.PointToScreen(Mouse.GetPosition(Me))

        ShowSimonInfoWithText(infoText, newPos)
    End Sub

    ''' <summary>
    ''' Adapter that lets the login data, which only gets a delegate, raise this control's event.
    ''' </summary>
    Private Sub RaiseUnsuccessfulLogin(input As String)
        RaiseEvent sbLoginUnsuccessful(input)
    End Sub

    Private Sub userControl_TouchDown(sender As Object, e As TouchEventArgs)
    End Sub

    ''' <summary>
    ''' Expects the sender's Tag to already hold a complete OpenSchemaInNewWindowEventArgs. Any
    ''' other sender or Tag makes this a silent no-op.
    ''' </summary>
    Private Async Sub RaiseOpenSchemaInNewWindow(sender As Object, e As RoutedEventArgs)
        If sender IsNot Nothing AndAlso TypeOf sender Is FrameworkElement Then
            Dim tagValue As Object = CType(sender, FrameworkElement).Tag
            If tagValue IsNot Nothing AndAlso TypeOf tagValue Is OpenSchemaInNewWindowEventArgs Then
                Dim e2 As OpenSchemaInNewWindowEventArgs = CType(tagValue, OpenSchemaInNewWindowEventArgs)
                ' Raises only when the awaited check returns True; a failed or declined login
                ' opens nothing.
                If Await clsSiMonButtonLogin.CheckIfLoginNecessaryAndSuccessful(e2.LoginInformation) Then
                    RaiseEvent sbOpenSchemaInNewWindow(Me, e2)
                End If
            End If
        End If
    End Sub

End Class
