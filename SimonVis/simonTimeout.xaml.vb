' A WPF control that wraps content and raises stResetXAML to ask its host to switch a target grid
' to a reset schema, either after a period with no user input or on a fixed repeating schedule,
' while it shows an mm:ss countdown to the idle reset. Control_Loaded builds three timers from the
' dependency properties: a one-shot idle timer in seconds, a repeating periodic timer in minutes,
' and a one-second DispatcherTimer that refreshes the countdown. Control_Unloaded detaches and
' releases them. Mouse, touch, stylus and scroll handlers restart the idle timer and move the
' deadline in _DateTimeForIdleElapse, which the countdown reads. System.Timers callbacks run on
' pool threads, so dependency-property access and the event go through the application Dispatcher.
Option Explicit On

Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports SiMon_Classes

''' <summary>
''' Child elements written inside this control in XAML are assigned to InnerContent.
''' </summary>
<ContentProperty("InnerContent")>
Public Class simonTimeout
    Inherits SimonControlBase

    ''' <summary>
    ''' AutoReset is False, so Elapsed fires once per start and runs on a thread-pool thread. Only
    ''' ResetAndStartIdleTimer starts it again.
    ''' </summary>
    Dim _IdleResetTimer As System.Timers.Timer
    ''' <summary>
    ''' Created with AutoReset True at Load, so once started it keeps firing every interval whether
    ''' or not the user is active.
    ''' </summary>
    Dim _PeriodicResetTimer As System.Timers.Timer
    ''' <summary>
    ''' Ticks on the thread that created it and drives CalculateRemainingTime. Each Load replaces
    ''' the instance and Unload sets it to Nothing, which ResetAndStartIdleTimer treats as not
    ''' loaded.
    ''' </summary>
    Dim _DispatchTimer As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(1000)}
    Dim _TimeRemainingString As String = ""
    ''' <summary>
    ''' Absolute time at which the idle timer is due, written only by ResetAndStartIdleTimer. While
    ''' it stays MinValue or in the past, CalculateRemainingTime writes nothing.
    ''' </summary>
    Dim _DateTimeForIdleElapse As Date = Date.MinValue

    Dim m_RemainingTimeUntilIdleReset As String
    Dim m_RemainingTimeMessage As String
    Dim m_TargetGrid As String
    Dim m_ResetSchemaName As String
    Dim m_DurationUntilIdleReset As Integer
    Dim m_DoIdleReset As Integer
    Dim m_StartIdleResetImmediately As Integer
    Dim m_DurationUntilPeriodicReset As Integer
    Dim m_DoPeriodicReset As Integer

#Region "Control Loaded and Unloaded"

    ''' <summary>
    ''' Reads the durations and flags once, builds fresh timers and wires their handlers, then
    ''' starts the idle and periodic timers only when the flags ask for it. Any failure is logged
    ''' and the remaining setup is skipped.
    ''' </summary>
    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            Dim remainingTimeUntilIdleReset = CInt(userControl.GetValue(simonTimeout.DurationUntilIdleResetProperty))
            ' The default duration of 300 seconds formats as "05:00". The format keeps only the
            ' minutes and seconds components.
            Dim timeSpanToString As String = TimeSpan.FromSeconds(remainingTimeUntilIdleReset).ToString("mm\:ss")

            Dim durationUntilPeriodicReset = CInt(userControl.GetValue(simonTimeout.DurationUntilPeriodicResetProperty))

            Application.Current.Dispatcher.Invoke(Sub()
                                                      userControl.SetValue(simonTimeout.RemainingTimeUntilIdleResetProperty, timeSpanToString)
                                                  End Sub)
            _IdleResetTimer = New Timers.Timer With {.AutoReset = False}
            ' Converts seconds to milliseconds, so 300 becomes 300000. Timers.Timer rejects an
            ' interval of zero or less, which jumps to the outer Catch before any handler is
            ' attached or timer started.
            _IdleResetTimer.Interval = remainingTimeUntilIdleReset * 1000
            _PeriodicResetTimer = New Timers.Timer With {.AutoReset = True}
            ' Converts minutes to milliseconds, so the default of 720 gives 43,200,000 ms, or 12
            ' hours.
            _PeriodicResetTimer.Interval = durationUntilPeriodicReset * 60 * 1000
            ' Created on the loading UI thread, so its Dispatcher is the one
            ' CalculateRemainingTime invokes on.
            _DispatchTimer = New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(1000)}

            Try
                RemoveHandler _IdleResetTimer.Elapsed, AddressOf ResetTimerElapsed
                RemoveHandler _PeriodicResetTimer.Elapsed, AddressOf RegularResetTimerElapsed
                RemoveHandler _DispatchTimer.Tick, AddressOf RemainingTimeTimerElapsed
            Catch ex As Exception
                Logging.LogError(ex)
            End Try

            ' The handlers take no parameters; Visual Basic relaxed delegate conversion lets
            ' AddressOf bind them to Elapsed and Tick anyway.
            AddHandler _IdleResetTimer.Elapsed, AddressOf ResetTimerElapsed
            AddHandler _PeriodicResetTimer.Elapsed, AddressOf RegularResetTimerElapsed
            AddHandler _DispatchTimer.Tick, AddressOf RemainingTimeTimerElapsed

            Dim doIdleReset = CInt(userControl.GetValue(simonTimeout.DoIdleResetProperty))
            Dim startIdleResetImmediately = CInt(userControl.GetValue(simonTimeout.StartIdleResetImmediatelyProperty))
            Dim doPeriodicReset = CInt(userControl.GetValue(simonTimeout.DoPeriodicResetProperty))
            ' Both flags must be exactly 1. With the default StartIdleResetImmediately of 0, no
            ' idle countdown runs until the first input, and the display keeps the full duration.
            If doIdleReset = 1 AndAlso startIdleResetImmediately = 1 Then
                ResetAndStartIdleTimer()
            End If
            If doPeriodicReset = 1 Then
                ' Stop before Start makes the timer begin a fresh full interval.
                _PeriodicResetTimer.Stop()
                _PeriodicResetTimer.Start()
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)
        Try
            ' Handlers are detached first, so later Elapsed or Tick events can no longer trigger a
            ' reset.
            RemoveHandler _IdleResetTimer.Elapsed, AddressOf ResetTimerElapsed
            RemoveHandler _PeriodicResetTimer.Elapsed, AddressOf RegularResetTimerElapsed
            RemoveHandler _DispatchTimer.Tick, AddressOf RemainingTimeTimerElapsed
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        'Close the timers; a load whose setup stopped at a duration of zero or less made no
        ' periodic or dispatch timer.
        _PeriodicResetTimer?.Stop()
        _PeriodicResetTimer?.Close()
        _PeriodicResetTimer?.Dispose()
        _IdleResetTimer.Stop()
        _IdleResetTimer.Close()
        _IdleResetTimer.Dispose()
        If _DispatchTimer IsNot Nothing Then
            _DispatchTimer.Stop()
            _DispatchTimer.IsEnabled = False
        End If
        ' A Nothing timer makes ResetAndStartIdleTimer return early for input that arrives after
        ' unload. The next Load creates a new instance.
        _DispatchTimer = Nothing

        ' Puts the display back to the full duration, so a partial countdown is not left showing.
        Dim remainingTimeUntilIdleReset As Integer = CInt(userControl.GetValue(simonTimeout.DurationUntilIdleResetProperty))
        Dim timeSpanToString As String = TimeSpan.FromSeconds(remainingTimeUntilIdleReset).ToString("mm\:ss")

        Application.Current.Dispatcher.Invoke(Sub()
                                                  userControl.SetValue(simonTimeout.RemainingTimeUntilIdleResetProperty, timeSpanToString)
                                              End Sub)

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Holds the wrapped content supplied through the ContentProperty attribute.
    ''' </summary>
    Public Property InnerContent As Object
        Get
            Return GetValue(InnerContentProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(InnerContentProperty, value)
        End Set
    End Property

    Public Shared ReadOnly InnerContentProperty As DependencyProperty =
    DependencyProperty.Register("InnerContent", GetType(Object),
    GetType(simonTimeout), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender,
    New PropertyChangedCallback(AddressOf InnerContentChanged)))
    ''' <summary>
    ''' Every changed callback in this region is empty. Values are read only when timers are built
    ''' or restarted, so a change after Load takes effect only at those points.
    ''' </summary>
    Private Shared Sub InnerContentChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

#Region "RemainingDateTime"

    Public Property RemainingTimeVisibility As String
        Get
            Return DirectCast(GetValue(RemainingTimeVisibilityProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(RemainingTimeVisibilityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' String-typed, with a default of "Visible".
    ''' </summary>
    Public Shared ReadOnly RemainingTimeVisibilityProperty As DependencyProperty =
    DependencyProperty.Register("RemainingTimeVisibility", GetType(String),
    GetType(simonTimeout), New FrameworkPropertyMetadata("Visible", FrameworkPropertyMetadataOptions.AffectsRender,
    New PropertyChangedCallback(AddressOf RemainingTimeVisibilityChanged)))

    Private Shared Sub RemainingTimeVisibilityChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property RemainingTimeHorizontalAlignment As String
        Get
            Return DirectCast(GetValue(RemainingTimeHorizontalAlignmentProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(RemainingTimeHorizontalAlignmentProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RemainingTimeHorizontalAlignmentProperty As DependencyProperty =
    DependencyProperty.Register("RemainingTimeHorizontalAlignment", GetType(String),
    GetType(simonTimeout), New FrameworkPropertyMetadata("Left", FrameworkPropertyMetadataOptions.AffectsRender,
    New PropertyChangedCallback(AddressOf RemainingTimeHorizontalAlignmentChanged)))

    Private Shared Sub RemainingTimeHorizontalAlignmentChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property RemainingTimeVerticalAlignment As String
        Get
            Return DirectCast(GetValue(RemainingTimeVerticalAlignmentProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(RemainingTimeVerticalAlignmentProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RemainingTimeVerticalAlignmentProperty As DependencyProperty =
    DependencyProperty.Register("RemainingTimeVerticalAlignment", GetType(String),
    GetType(simonTimeout), New FrameworkPropertyMetadata("Bottom", FrameworkPropertyMetadataOptions.AffectsRender,
    New PropertyChangedCallback(AddressOf RemainingTimeVerticalAlignmentChanged)))

    Private Shared Sub RemainingTimeVerticalAlignmentChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property RemainingTimeUntilIdleReset As String
        Get
            Return DirectCast(GetValue(RemainingTimeUntilIdleResetProperty), String)
        End Get
        Set(value As String)
            SetValue(RemainingTimeUntilIdleResetProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Written by the code with the mm:ss countdown and empty until the first Load, so bindings see
    ''' it as output rather than configuration.
    ''' </summary>
    Public Shared ReadOnly RemainingTimeUntilIdleResetProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register("RemainingTimeUntilIdleReset", GetType(String),
        GetType(simonTimeout), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf RemainingTimeUntilIdleResetChanged)))

    Private Shared Sub RemainingTimeUntilIdleResetChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region

    Public Property RemainingTimeMessage As String
        Get
            Return DirectCast(GetValue(RemainingTimeMessageProperty), String)
        End Get
        Set(value As String)
            SetValue(RemainingTimeMessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Default caption shown next to the countdown.
    ''' </summary>
    Public Shared ReadOnly RemainingTimeMessageProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register("RemainingTimeMessage", GetType(String),
        GetType(simonTimeout), New FrameworkPropertyMetadata("Automatische Navigation zur Hauptansicht in:", FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf RemainingTimeMessageChanged)))

    Private Shared Sub RemainingTimeMessageChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property TargetGrid As String
        Get
            Return DirectCast(GetValue(TargetGridProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetGridProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Grid name that ResetTargetGridToResetSchema places in the event data. It defaults to empty.
    ''' </summary>
    Public Shared ReadOnly TargetGridProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register("TargetGrid", GetType(String),
        GetType(simonTimeout), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf TargetGridChanged)))

    Private Shared Sub TargetGridChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property ResetSchemaName As String
        Get
            Return DirectCast(GetValue(ResetSchemaNameProperty), String)
        End Get
        Set(value As String)
            SetValue(ResetSchemaNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Schema name sent with the reset event. It defaults to "Main".
    ''' </summary>
    Public Shared ReadOnly ResetSchemaNameProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register("ResetSchemaName", GetType(String),
        GetType(simonTimeout), New FrameworkPropertyMetadata("Main", FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf ResetSchemaNameChanged)))

    Private Shared Sub ResetSchemaNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property DurationUntilIdleReset As Integer
        Get
            Return DirectCast(GetValue(DurationUntilIdleResetProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(DurationUntilIdleResetProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Given in seconds. The idle timer interval is fixed at Load, but the deadline is re-read on
    ''' every restart, so a later change moves the displayed countdown without changing when the
    ''' timer fires.
    ''' </summary>
    Public Shared ReadOnly DurationUntilIdleResetProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register("DurationUntilIdleReset", GetType(Integer),
        GetType(simonTimeout), New FrameworkPropertyMetadata(300, FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf DurationUntilIdleChanged)))

    Private Shared Sub DurationUntilIdleChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property DoIdleReset As Integer
        Get
            Return DirectCast(GetValue(DoIdleResetProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(DoIdleResetProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Control_Loaded auto-starts only on exactly 1, while CheckIfIdleResetActive accepts any value
    ''' other than 0 for input restarts.
    ''' </summary>
    Public Shared ReadOnly DoIdleResetProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register("DoIdleReset", GetType(Integer),
        GetType(simonTimeout), New FrameworkPropertyMetadata(1, FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf DoIdleResetPropertyChanged)))

    Private Shared Sub DoIdleResetPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property StartIdleResetImmediately As Integer
        Get
            Return DirectCast(GetValue(StartIdleResetImmediatelyProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(StartIdleResetImmediatelyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Takes effect only at Load and only when DoIdleReset is also 1.
    ''' </summary>
    Public Shared ReadOnly StartIdleResetImmediatelyProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register("StartIdleResetImmediately", GetType(Integer),
        GetType(simonTimeout), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf StartIdleResetImmediatelyChanged)))

    Private Shared Sub StartIdleResetImmediatelyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property DurationUntilPeriodicReset As Integer
        Get
            Return DirectCast(GetValue(DurationUntilPeriodicResetProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(DurationUntilPeriodicResetProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Given in minutes and read only at Load.
    ''' </summary>
    Public Shared ReadOnly DurationUntilPeriodicResetProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register("DurationUntilPeriodicReset", GetType(Integer),
        GetType(simonTimeout), New FrameworkPropertyMetadata(720, FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf DurationUntilPeriodicResetChanged)))

    Private Shared Sub DurationUntilPeriodicResetChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property DoPeriodicReset As Integer
        Get
            Return DirectCast(GetValue(DoPeriodicResetProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(DoPeriodicResetProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When 1 at Load, the periodic timer starts. It defaults to 0, which leaves the periodic timer
    ''' created but stopped.
    ''' </summary>
    Public Shared ReadOnly DoPeriodicResetProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register("DoPeriodicReset", GetType(Integer),
        GetType(simonTimeout), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf DoPeriodicResetChanged)))

    Private Shared Sub DoPeriodicResetChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region

#Region "resetschema Event for change-resetschema XAML page"

    ''' <summary>
    ''' Shadows hides any inherited member with this name. Subscribers receive data built from
    ''' ResetSchemaName and TargetGrid with Nothing as the third argument, raised on the UI thread.
    ''' </summary>
    Public Shadows Event stResetXAML As EventHandler(Of SimonButtonClickData)

#End Region

#Region "Timer Events"

    ''' <summary>
    ''' Runs on a pool thread when the one-shot idle timer expires. It restores the full-duration
    ''' display before raising the reset. The dispatch timer keeps ticking, but with the deadline
    ''' now past, CalculateRemainingTime leaves that display alone until the next input.
    ''' </summary>
    Public Sub ResetTimerElapsed()
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim remainingTimeUntilIdleReset = CInt(userControl.GetValue(simonTimeout.DurationUntilIdleResetProperty))
                                                  Dim timeSpanToString As String = TimeSpan.FromSeconds(remainingTimeUntilIdleReset).ToString("mm\:ss")
                                                  userControl.SetValue(simonTimeout.RemainingTimeUntilIdleResetProperty, timeSpanToString)
                                              End Sub)
        ResetTargetGridToResetSchema()
    End Sub

    ''' <summary>
    ''' Raises the reset on every periodic interval, independent of idle state and the countdown.
    ''' </summary>
    Public Sub RegularResetTimerElapsed()
        ResetTargetGridToResetSchema()
    End Sub

    ''' <summary>
    ''' Runs once a second on the UI thread while the dispatch timer is enabled.
    ''' </summary>
    Public Sub RemainingTimeTimerElapsed()
        CalculateRemainingTime()
    End Sub

#End Region

#Region "Function that resets the IdleTimer"

    ''' <summary>
    ''' The Preview events tunnel from the root, so this control sees clicks, touches and stylus
    ''' presses even when a child element handles them.
    ''' </summary>
    Private Sub Control_PreviewMouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        If CheckIfIdleResetActive() = True Then
            ResetAndStartIdleTimer()
        End If
    End Sub

    Private Sub Control_PreviewTouchDown(sender As System.Object, e As System.Windows.Input.TouchEventArgs)
        If CheckIfIdleResetActive() = True Then
            ResetAndStartIdleTimer()
        End If
    End Sub

    Private Sub Control_PreviewStylusDown(sender As System.Object, e As System.Windows.Input.StylusDownEventArgs)
        If CheckIfIdleResetActive() = True Then
            ResetAndStartIdleTimer()
        End If
    End Sub

    ''' <summary>
    ''' MouseDown bubbles, so it arrives only when no child marked the event handled. The Preview
    ''' handlers above cover those cases.
    ''' </summary>
    Private Sub Control_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        If CheckIfIdleResetActive() = True Then
            ResetAndStartIdleTimer()
        End If
    End Sub

    ''' <summary>
    ''' Restarts the idle countdown from full length: it stops both timers, computes a new deadline,
    ''' restarts them and refreshes the display at once. Exceptions are logged and not rethrown.
    ''' </summary>
    Private Sub ResetAndStartIdleTimer()
        Try

            ' Returns early before the first Load or after Unload, when the timers do not exist.
            If _IdleResetTimer Is Nothing _
                    OrElse _DispatchTimer Is Nothing Then
                Return
            End If

            _IdleResetTimer.Stop()
            _DispatchTimer.Stop()

            ' For example, a duration of 300 and input at 10:00:00 give a deadline of 10:05:00.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Dim remainingTimeUntilIdleReset = CInt(userControl.GetValue(simonTimeout.DurationUntilIdleResetProperty))
                                                      _DateTimeForIdleElapse = Date.Now + TimeSpan.FromSeconds(remainingTimeUntilIdleReset)
                                                  End Sub)
            _IdleResetTimer.Start()
            _DispatchTimer.Start()

            ' Updates the display right away instead of waiting up to a second for the next tick.
            ' Because a few milliseconds have already passed, 300 seconds can show as "04:59"
            ' here.
            CalculateRemainingTime()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads both names on the UI thread and raises the event there, so subscribers run on the UI
    ''' thread even when a timer thread calls this.
    ''' </summary>
    Private Sub ResetTargetGridToResetSchema()
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim targetGridValue As String = userControl.GetValue(simonTimeout.TargetGridProperty).ToString()
                                                  Dim resetSchemaNameValue As String = userControl.GetValue(simonTimeout.ResetSchemaNameProperty).ToString()
                                                  RaiseEvent stResetXAML(Me, New SimonButtonClickData(resetSchemaNameValue, targetGridValue, Nothing))
                                              End Sub)
    End Sub

    ''' <summary>
    ''' Invoke blocks until the lambda has run, so the local holds the current property value when
    ''' it is tested. Only 0 counts as inactive.
    ''' </summary>
    Private Function CheckIfIdleResetActive() As Boolean
        Dim doIdleReset As Integer = 1

        Application.Current.Dispatcher.Invoke(Sub()
                                                  doIdleReset = CInt(userControl.GetValue(simonTimeout.DoIdleResetProperty))
                                              End Sub)

        If doIdleReset = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

#End Region

#Region "Function to calculate and set the remaining time"

    ''' <summary>
    ''' Writes the countdown only while the deadline lies in the future. For example, a deadline of
    ''' 10:05:00 at 10:02:30.4 leaves 149.6 seconds, shown as "02:29" because the format truncates.
    ''' </summary>
    Private Sub CalculateRemainingTime()
        ' Calculate the remaining time and display it
        If _DateTimeForIdleElapse > Date.Now Then
            Dim remainingTimeSpan As TimeSpan = TimeSpan.FromSeconds((_DateTimeForIdleElapse - Date.Now).TotalSeconds)
            _TimeRemainingString = remainingTimeSpan.ToString("mm\:ss")
            ' Callers are already on this dispatcher's thread, either from a Tick or from an input
            ' handler, so the lambda runs inline.
            _DispatchTimer.Dispatcher.Invoke(Sub()
                                                 userControl.SetValue(simonTimeout.RemainingTimeUntilIdleResetProperty, _TimeRemainingString)
                                             End Sub)
        End If
    End Sub


#End Region

#Region "ScrollViewer Change Handler"

    ''' <summary>
    ''' Scrolling inside the content counts as activity, so it also restarts the idle countdown.
    ''' </summary>
    Private Sub Control_ScrollViewer_ScrollChanged(sender As System.Object, e As System.Windows.Controls.ScrollChangedEventArgs)
        If CheckIfIdleResetActive() = True Then
            ResetAndStartIdleTimer()
        End If
    End Sub

#End Region

End Class
