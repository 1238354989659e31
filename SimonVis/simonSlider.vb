' Provides a slider control tied to one or more data konfigs looked up by name in the cache. The
' first konfig found drives the slider position, and the user's moves are sent to every konfig
' found through the websocket sender. On Loaded the control reads its bounds from the MinValue and
' MaxValue text, resolves the pipe-separated TargetDataKonfigs list, subscribes to the first
' konfig's PropertyChanged and picks a theme style; Unloaded drops that subscription. Incoming
' konfig changes flow through UpdateSliderValue into a clamped SliderValue. Outgoing changes from
' Slider_ValueChanged are debounced by a 250 ms DispatcherTimer, so only the last value of a burst
' is posted.
Imports System.ComponentModel
Imports SiMon_Classes
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Threading

''' <summary>
''' Relies on SetProperty, RaisePropertyChanged, CacheInstance, LogControl and
''' TryParseDoubleForViewerCulture from SimonControlBase for notification, lookup, logging and
''' culture-aware parsing.
''' </summary>
Public Class simonSlider
    Inherits SimonControlBase


    ''' <summary>
    ''' Quiet period for the send debounce. Each slider move restarts this interval, so a value is
    ''' posted only after moves pause for 250 ms.
    ''' </summary>
    Private ReadOnly _DispatcherTimerInterval As TimeSpan = TimeSpan.FromMilliseconds(250)
    ''' <summary>
    ''' Stopped inside its own Tick handler, so it fires at most once per restart instead of
    ''' repeating.
    ''' </summary>
    Private ReadOnly _DispatcherTimer As New DispatcherTimer With {
            .Interval = _DispatcherTimerInterval
        }
    ''' <summary>
    ''' Every konfig resolved from TargetDataKonfigs, in list order; each one receives outgoing
    ''' slider values. A name listed twice is resolved and posted to twice.
    ''' </summary>
    Private ReadOnly _DataKonfigs As New List(Of clsDataKonfig)
    ''' <summary>
    ''' Taken from the cache during Control_Loaded; stays Nothing if no cache was available.
    ''' </summary>
    Private _WebsocketSender As IViewerWebsocketSender
    ''' <summary>
    ''' The first resolved konfig; its PropertyChanged is the only inbound source for SliderValue.
    ''' Once it is set, later Loaded events reuse it instead of parsing TargetDataKonfigs again.
    ''' </summary>
    Private _UpdateDataKonfig As clsDataKonfig
    ''' <summary>
    ''' Newest value reported by Slider_ValueChanged and read when the debounce timer fires.
    ''' Intermediate values of a drag are overwritten and never sent.
    ''' </summary>
    Private _LatestSliderValue As Double


    ''' <summary>
    ''' These keys are resolved through SetResourceReference in the constructor, so the three style
    ''' properties follow the resource dictionary instead of holding a fixed Style.
    ''' </summary>
    Private Const _RegularStyleKey As String = "MahApps.Styles.Slider.Win10"
    Private Const _RegularAltStyleKey As String = "MahApps.Styles.Slider"
    Private Const _FlatStyleKey As String = "MahApps.Styles.Slider.Flat"

    ''' <summary>
    ''' Only wires up handlers and style references. Bounds and konfigs are read later in
    ''' Control_Loaded, because property values set in XAML are applied after the constructor runs.
    ''' </summary>
    Public Sub New()

        AddHandler Me.PropertyChanged, AddressOf ControlPropertyChangedHandler
        AddHandler _DispatcherTimer.Tick, AddressOf DispatcherTimerTickHandler
        AddHandler Me.Loaded, AddressOf Control_Loaded
        AddHandler Me.Unloaded, AddressOf Control_Unloaded

        ' Set style keys
        SetResourceReference(RegularStyleProperty, _RegularStyleKey)
        SetResourceReference(RegularAltStyleProperty, _RegularAltStyleKey)
        SetResourceReference(FlatStyleProperty, _FlatStyleKey)

    End Sub

    Private Sub ControlPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Any property change on the update konfig, whatever its name, triggers a full re-read of its
    ''' last value.
    ''' </summary>
    Private Sub DataKonfigPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        ' Handle any updates from the update datakonfig that we are listening to
        UpdateSliderValue()
    End Sub

    ''' <summary>
    ''' Only _Integer and _Numeric konfigs move the slider. Any other type leaves SliderValue
    ''' unchanged.
    ''' </summary>
    Private Sub UpdateSliderValue()

        ' Requires _UpdateDataKonfig to be set. Both callers ensure this: Control_Loaded checks or
        ' assigns it first, and the PropertyChanged handler is only attached to it.
        With _UpdateDataKonfig
            Dim updatedValue As Double = 0 ' Used to hold incoming value
            Select Case .valuetyp
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' Logic, treat as int
                    updatedValue = .lastvalueint(True)
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    updatedValue = .lastvaluenumeric(True)
                Case Else
                    Exit Sub
            End Select
            ' Assign the clamped value to our slider to avoid over/under flow in slider ranges
            Dim clampedValue As Double = Math.Clamp(updatedValue, Minimum, Maximum)
            ' Example: with Minimum 0 and Maximum 100, an incoming 150 is stored as 100 and -5 as
            ' 0. Math.Clamp requires Minimum not to exceed Maximum, so MinValue must parse to no
            ' more than MaxValue.
            SliderValue = clampedValue
        End With

    End Sub

    ''' <summary>
    ''' Loaded can fire more than once, for example when the control leaves and rejoins the visual
    ''' tree. The first branch handles such a reload by re-attaching the handler that
    ''' Control_Unloaded removed and refreshing the value. Bounds, konfig list and theme from the
    ''' first load are kept as they were.
    ''' </summary>
    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)

        If _UpdateDataKonfig IsNot Nothing Then
            UpdateSliderValue()
            AddHandler _UpdateDataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
            Exit Sub
        End If

        ' Without a cache nothing can be resolved or sent, so the control stays inert and keeps
        ' its current bounds.
        Dim _Cache As clsCache = CacheInstance
        If _Cache Is Nothing Then
            Exit Sub
        End If

        _WebsocketSender = _Cache.WebsocketSender

        ' Parsed for the viewer culture, as in MinValueChanged and MaxValueChanged. Unreadable text
        ' keeps the current bound.
        Dim minParsed As Double
        Dim maxParsed As Double
        ' The MinValueChanged and MaxValueChanged callbacks run only when the text changes from
        ' its default. A control that keeps the default text therefore reaches this point with
        ' Minimum and Maximum still 0, and parsing here applies the default text as well.
        If Not TryParseDoubleForViewerCulture(MinValue, minParsed) Then minParsed = Minimum
        If Not TryParseDoubleForViewerCulture(MaxValue, maxParsed) Then maxParsed = Maximum
        Minimum = minParsed
        Maximum = maxParsed

        ' Display bounds are swapped when the direction is reversed. Example: if MinValue parses
        ' to 0 and MaxValue to 100, reversal gives DisplayMinimum 100 and DisplayMaximum 0, while
        ' Minimum and Maximum stay 0 and 100.
        If IsDirectionReversed Then
            DisplayMinimum = maxParsed
            DisplayMaximum = minParsed
        Else
            DisplayMinimum = minParsed
            DisplayMaximum = maxParsed
        End If


        ' An empty result leaves _DataKonfigs, _UpdateDataKonfig and SliderThemeStyle untouched,
        ' so the next Loaded runs this whole path again.
        Dim parsedDks As List(Of clsDataKonfig) = ParseDataKonfigs()
        If parsedDks.Count = 0 Then
            Exit Sub
        End If

        _DataKonfigs.Clear()
        _DataKonfigs.AddRange(parsedDks)
        ' This is the first resolved konfig, not necessarily the first listed name. Names missing
        ' from the cache are skipped, so the update konfig can come from a later entry.
        _UpdateDataKonfig = parsedDks(0)
        AddHandler _UpdateDataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
        LogControl($"Found and set datakonfig {_UpdateDataKonfig.sName} as update datakonfig")

        ' Set theme
        Select Case SliderTheme
            ' A SliderTheme outside these three cases leaves SliderThemeStyle as it was.
            Case SliderTheme.Regular
                SliderThemeStyle = RegularStyle
            Case SliderTheme.RegularAlternative
                SliderThemeStyle = RegularAltStyle
            Case SliderTheme.Flat
                SliderThemeStyle = FlatStyle
        End Select


        ' Set things up from existing
        UpdateSliderValue()

    End Sub

    ''' <summary>
    ''' Splits TargetDataKonfigs on the pipe character, trims each entry, drops empty entries, and
    ''' looks each name up in the cache dictionary. Example: " A | | B " yields names A and B; if
    ''' only B is cached, the result holds just B's konfig. Unknown names are logged and skipped, so
    ''' an empty list means no name matched.
    ''' </summary>
    Private Function ParseDataKonfigs() As List(Of clsDataKonfig)

        Dim targetDataKonfigsString As String = Me.TargetDataKonfigs

        If String.IsNullOrWhiteSpace(targetDataKonfigsString) Then
            Return New List(Of clsDataKonfig)
        End If

        Dim dataKonfigs As String() = targetDataKonfigsString.Split("|"c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
        ' Split never returns Nothing. With RemoveEmptyEntries and TrimEntries, text made only of
        ' separators and spaces, such as "| |", yields zero entries.
        If dataKonfigs Is Nothing OrElse dataKonfigs.Count = 0 Then
            Return New List(Of clsDataKonfig)
        End If

        Dim parsedDks As New List(Of clsDataKonfig)
        For Each targetDataKonfigName As String In dataKonfigs
            Dim targetDataKonfig As clsDataKonfig = Nothing
            ' CacheInstance is used here without its own null check. This method is reached only
            ' from Control_Loaded, after that method has confirmed the cache exists.
            If Not CacheInstance.NewDKCacheDictionary.TryGetValue(targetDataKonfigName, targetDataKonfig) Then
                LogControl($"Could not find DK {targetDataKonfigName}")
                Continue For
            End If
            parsedDks.Add(targetDataKonfig)
        Next

        Return parsedDks

    End Function

    ''' <summary>
    ''' Only the inbound handler is detached. _DataKonfigs, _UpdateDataKonfig and the timer are left
    ''' as they are, so a debounce already counting down still fires and posts its value.
    ''' </summary>
    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)

        If _UpdateDataKonfig IsNot Nothing Then
            RemoveHandler _UpdateDataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
        End If

    End Sub

    ''' <summary>
    ''' Debounce step: every change stores the newest value and restarts the timer. A drag whose
    ''' changes arrive less than 250 ms apart therefore produces one post, carrying the final value.
    ''' </summary>
    Protected Sub Slider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))

        _LatestSliderValue = e.NewValue

        ' Stop followed by Start resets the countdown. Calling Start on a DispatcherTimer that is
        ' already enabled does not restart its interval.
        If _DispatcherTimer.IsEnabled Then
            _DispatcherTimer.Stop()
        End If

        _DispatcherTimer.Start()
    End Sub

    Private Sub DispatcherTimerTickHandler(sender As Object, e As EventArgs)

        ' Stopped first so the timer fires once per burst instead of every 250 ms.
        _DispatcherTimer.Stop()

        ' Copied once so every konfig in the loop receives the same value.
        Dim newValue As Double = _LatestSliderValue


        LogControl($"Sending value: {_LatestSliderValue}")

        ' Every parsed data konfig receives the value, not just the update konfig. Types other
        ' than _Integer and _Numeric are skipped. _WebsocketSender is assigned in Control_Loaded
        ' before _DataKonfigs is filled, so it is set whenever this loop has entries.
        For Each dk As clsDataKonfig In _DataKonfigs
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' Logic, treat as int
                    Dim newValueAsInt As Integer = CInt(newValue)
                    _WebsocketSender.PostDKToWebsocket(dk, newValueAsInt.ToString, "")
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    ' Numeric konfigs receive the Double itself, while integer konfigs above
                    ' receive the rounded value as text.
                    _WebsocketSender.PostDKToWebsocket(dk, newValue, "")
            End Select
        Next

    End Sub


    ''' <summary>
    ''' Moves the slider to the end displayed as the maximum. With the direction reversed, that end
    ''' holds Minimum, which matches the swapped DisplayMaximum set in Control_Loaded.
    ''' </summary>
    Protected Sub SetMaximumHandler(sender As Object, e As RoutedEventArgs)

        If Me.IsDirectionReversed Then
            SliderValue = Minimum
        Else
            SliderValue = Maximum
        End If

    End Sub

    ''' <summary>
    ''' Mirror of SetMaximumHandler: with the direction reversed, the end displayed as the minimum
    ''' holds Maximum.
    ''' </summary>
    Protected Sub SetMinimumHandler(sender As Object, e As RoutedEventArgs)

        If Me.IsDirectionReversed Then
            SliderValue = Maximum
        Else
            SliderValue = Minimum
        End If

    End Sub


    Private _SliderValue As Double
    ''' <summary>
    ''' Position shown by the slider, written by UpdateSliderValue with a clamped value and by the
    ''' two set handlers. Outgoing sends start from Slider_ValueChanged, not from this setter.
    ''' </summary>
    Public Property SliderValue As Double
        Get
            Return Me._SliderValue
        End Get
        Set(value As Double)
            SetProperty(Of Double)(_SliderValue, value, NameOf(SliderValue))
        End Set
    End Property

    Private _Minimum As Double
    ''' <summary>
    ''' The unswapped range used for clamping in UpdateSliderValue, set from MinValue and MaxValue
    ''' regardless of IsDirectionReversed.
    ''' </summary>
    Public Property Minimum As Double
        Get
            Return Me._Minimum
        End Get
        Set(value As Double)
            SetProperty(Of Double)(_Minimum, value, NameOf(Minimum))
        End Set
    End Property

    Private _Maximum As Double
    Public Property Maximum As Double
        Get
            Return Me._Maximum
        End Get
        Set(value As Double)
            SetProperty(Of Double)(_Maximum, value, NameOf(Maximum))
        End Set
    End Property

    Private _DisplayMinimum As Double
    ''' <summary>
    ''' Equal to Minimum and Maximum when not reversed, and swapped when reversed. They are kept
    ''' separate from the real range so the clamp always uses unswapped bounds.
    ''' </summary>
    Public Property DisplayMinimum As Double
        Get
            Return Me._DisplayMinimum
        End Get
        Set(value As Double)
            SetProperty(Of Double)(_DisplayMinimum, value, NameOf(DisplayMinimum))
        End Set
    End Property

    Private _DisplayMaximum As Double
    Public Property DisplayMaximum As Double
        Get
            Return Me._DisplayMaximum
        End Get
        Set(value As Double)
            SetProperty(Of Double)(_DisplayMaximum, value, NameOf(DisplayMaximum))
        End Set
    End Property

    ''' <summary>
    ''' A single instance for the control's lifetime. TicksChanged edits it in place and then raises
    ''' TickCollection by name, because the reference itself never changes.
    ''' </summary>
    Private ReadOnly _TickCollection As New DoubleCollection
    Public ReadOnly Property TickCollection As DoubleCollection
        Get
            Return _TickCollection
        End Get
    End Property

    Private _SliderThemeStyle As Style
    ''' <summary>
    ''' Assigned in Control_Loaded from one of the three resource-backed style properties, according
    ''' to SliderTheme. It is set nowhere else in this class.
    ''' </summary>
    Public Property SliderThemeStyle As Style
        Get
            Return Me._SliderThemeStyle
        End Get
        Set(value As Style)
            Me._SliderThemeStyle = value
            Me.RaisePropertyChanged(NameOf(SliderThemeStyle))
        End Set
    End Property


    ''' <summary>
    ''' Held as text so it can be parsed with the viewer culture. The callback applies a changed
    ''' value immediately, and Control_Loaded parses it again on the first successful load.
    ''' </summary>
    Public Shared ReadOnly MinValueProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MinValue),
        GetType(String),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            "0,0",
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf MinValueChanged))
    Public Property MinValue As String
        Get
            Return CStr(GetValue(MinValueProperty))
        End Get
        Set(value As String)
            SetValue(MinValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Text that cannot be parsed is ignored, so the previous Minimum and display bound are kept.
    ''' </summary>
    Private Shared Sub MinValueChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        Dim _ctrl As simonSlider = CType(d, simonSlider)

        Dim _NewValue As String = CStr(e.NewValue)
        Dim parsedValue As Double = 0
        If TryParseDoubleForViewerCulture(_NewValue, parsedValue) Then
            _ctrl.Minimum = parsedValue
            ' With the direction reversed, the lower bound is displayed at the maximum end.
            ' Example: new text parsing to 10 on a reversed slider sets Minimum to 10 and
            ' DisplayMaximum to 10.
            If _ctrl.IsDirectionReversed Then
                _ctrl.DisplayMaximum = parsedValue
            Else
                _ctrl.DisplayMinimum = parsedValue
            End If
        End If

    End Sub

    Public Shared ReadOnly MaxValueProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MaxValue),
        GetType(String),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            "100,0",
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf MaxValueChanged))
    Public Property MaxValue As String
        Get
            Return CStr(GetValue(MaxValueProperty))
        End Get
        Set(value As String)
            SetValue(MaxValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Mirror of MinValueChanged for the upper bound: Maximum is always updated, and the display
    ''' bound chosen depends on IsDirectionReversed.
    ''' </summary>
    Private Shared Sub MaxValueChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        Dim _ctrl As simonSlider = CType(d, simonSlider)

        Dim _NewValue As String = CStr(e.NewValue)
        Dim parsedValue As Double = 0
        If TryParseDoubleForViewerCulture(_NewValue, parsedValue) Then
            _ctrl.Maximum = parsedValue
            If _ctrl.IsDirectionReversed Then
                _ctrl.DisplayMinimum = parsedValue
            Else
                _ctrl.DisplayMaximum = parsedValue
            End If
        End If

    End Sub

    ''' <summary>
    ''' Pipe-separated konfig names, read only in Control_Loaded through ParseDataKonfigs. New names
    ''' take effect on a load where no update konfig has been found yet.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigsProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(TargetDataKonfigs),
        GetType(String),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            "",
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf TargetDataKonfigsChanged))
    Public Property TargetDataKonfigs As String
        Get
            Return CStr(GetValue(TargetDataKonfigsProperty))
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigsProperty, value)
        End Set
    End Property
    Private Shared Sub TargetDataKonfigsChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub


    Public Shared ReadOnly ShowMinMaxProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(ShowMinMax),
        GetType(Boolean),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            True,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf ShowMinMaxChanged))
    Public Property ShowMinMax As Boolean
        Get
            Return CBool(GetValue(ShowMinMaxProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowMinMaxProperty, value)
        End Set
    End Property
    Private Shared Sub ShowMinMaxChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        ' ReSharper disable once UnusedVariable
        Dim _ctrl As simonSlider = CType(d, simonSlider)

    End Sub


    ''' <summary>
    ''' Read in Control_Loaded, MinValueChanged, MaxValueChanged and both set handlers to choose the
    ''' display bound or the slider end. Display bounds already set are not re-swapped when this
    ''' value changes.
    ''' </summary>
    Public Shared ReadOnly IsDirectionReversedProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(IsDirectionReversed),
        GetType(Boolean),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            False,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf IsDirectionReversedChanged))
    Public Property IsDirectionReversed As Boolean
        Get
            Return CBool(GetValue(IsDirectionReversedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsDirectionReversedProperty, value)
        End Set
    End Property
    Private Shared Sub IsDirectionReversedChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        ' ReSharper disable once UnusedVariable
        Dim _ctrl As simonSlider = CType(d, simonSlider)

    End Sub


    ''' <summary>
    ''' Space-separated tick positions, each parsed with the viewer culture by TicksChanged into
    ''' TickCollection.
    ''' </summary>
    Public Shared ReadOnly TicksProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Ticks),
        GetType(String),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            "",
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf TicksChanged))
    Public Property Ticks As String
        Get
            Return CStr(GetValue(TicksProperty))
        End Get
        Set(value As String)
            SetValue(TicksProperty, value)
        End Set
    End Property
    Private Shared Sub TicksChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        Dim _ctrl As simonSlider = CType(d, simonSlider)

        Dim _NewValue As String = CStr(e.NewValue)

        ' Parse
        If Not String.IsNullOrWhiteSpace(_NewValue) Then
            Dim collection As New List(Of Double)
            Dim splitString = _NewValue.Split(" "c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
            For Each tickString As String In splitString
                Dim tickDouble As Double = Nothing
                If TryParseDoubleForViewerCulture(tickString, tickDouble) Then
                    collection.Add(tickDouble)
                End If
            Next

            ' Ticks are built in a temporary list first, so a fully invalid string never empties
            ' the existing ticks.
            If collection.Count > 0 Then
                ' Successfully parsed - clear list
                _ctrl.TickCollection.Clear()
                ' Add items
                For Each tick As Double In collection
                    _ctrl.TickCollection.Add(tick)
                Next
                _ctrl.RaisePropertyChanged(NameOf(TickCollection))
            End If
        End If

    End Sub


    Public Shared ReadOnly IsSnapToTickEnabledProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(IsSnapToTickEnabled),
        GetType(Boolean),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            False,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf IsSnapToTickEnabledChanged))
    Public Property IsSnapToTickEnabled As Boolean
        Get
            Return CBool(GetValue(IsSnapToTickEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsSnapToTickEnabledProperty, value)
        End Set
    End Property
    Private Shared Sub IsSnapToTickEnabledChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        ' ReSharper disable once UnusedVariable
        Dim _ctrl As simonSlider = CType(d, simonSlider)

    End Sub


    Public Shared ReadOnly TickPlacementProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(TickPlacement),
        GetType(TickPlacement),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            System.Windows.Controls.Primitives.TickPlacement.None,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf TickPlacementChanged))
    Public Property TickPlacement As TickPlacement
        Get
            Return CInt(CStr(GetValue(TickPlacementProperty)))
        End Get
        Set(value As TickPlacement)
            SetValue(TickPlacementProperty, value)
        End Set
    End Property
    Private Shared Sub TickPlacementChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        ' ReSharper disable once UnusedVariable
        Dim _ctrl As simonSlider = CType(d, simonSlider)

    End Sub


    Public Shared ReadOnly TickFrequencyProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(TickFrequency),
        GetType(Double),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            0.0,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf TickFrequencyChanged))
    Public Property TickFrequency As Double
        Get
            Return CDbl(GetValue(TickFrequencyProperty))
        End Get
        Set(value As Double)
            SetValue(TickFrequencyProperty, value)
        End Set
    End Property
    Private Shared Sub TickFrequencyChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        ' ReSharper disable once UnusedVariable
        Dim _ctrl As simonSlider = CType(d, simonSlider)

    End Sub

    Public Shared ReadOnly AutoToolTipPlacementProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(AutoToolTipPlacement),
        GetType(AutoToolTipPlacement),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            System.Windows.Controls.Primitives.AutoToolTipPlacement.TopLeft,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf AutoToolTipPlacementChanged))
    Public Property AutoToolTipPlacement As AutoToolTipPlacement
        Get
            Return CType(GetValue(AutoToolTipPlacementProperty), AutoToolTipPlacement)
        End Get
        Set(value As AutoToolTipPlacement)
            SetValue(AutoToolTipPlacementProperty, value)
        End Set
    End Property
    Private Shared Sub AutoToolTipPlacementChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        ' ReSharper disable once UnusedVariable
        Dim _ctrl As simonSlider = CType(d, simonSlider)

    End Sub


    ''' <summary>
    ''' Selects which of the three style properties Control_Loaded copies into SliderThemeStyle.
    ''' </summary>
    Public Shared ReadOnly SliderThemeProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(SliderTheme),
        GetType(SliderTheme),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            SliderTheme.Regular,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf SliderThemeChanged))
    Public Property SliderTheme As SliderTheme
        Get
            Return CType(GetValue(SliderThemeProperty), SliderTheme)
        End Get
        Set(value As SliderTheme)
            SetValue(SliderThemeProperty, value)
        End Set
    End Property
    Private Shared Sub SliderThemeChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        ' ReSharper disable once UnusedVariable
        Dim _ctrl As simonSlider = CType(d, simonSlider)

    End Sub


    ''' <summary>
    ''' Filled from _RegularStyleKey in the constructor through SetResourceReference. A local
    ''' assignment replaces that resource reference, after which dictionary changes no longer reach
    ''' it.
    ''' </summary>
    Public Shared ReadOnly RegularStyleProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(RegularStyle),
        GetType(Style),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            Nothing,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf RegularStyleChanged))
    Public Property RegularStyle As Style
        Get
            Return CType(GetValue(RegularStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(RegularStyleProperty, value)
        End Set
    End Property
    Private Shared Sub RegularStyleChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        ' ReSharper disable once UnusedVariable
        Dim _ctrl As simonSlider = CType(d, simonSlider)

    End Sub


    ''' <summary>
    ''' Same resource-reference pattern as RegularStyle, using _RegularAltStyleKey; chosen when
    ''' SliderTheme is RegularAlternative.
    ''' </summary>
    Public Shared ReadOnly RegularAltStyleProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(RegularAltStyle),
        GetType(Style),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            Nothing,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf RegularAltStyleChanged))
    Public Property RegularAltStyle As Style
        Get
            Return CType(GetValue(RegularAltStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(RegularAltStyleProperty, value)
        End Set
    End Property
    Private Shared Sub RegularAltStyleChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        ' ReSharper disable once UnusedVariable
        Dim _ctrl As simonSlider = CType(d, simonSlider)

    End Sub

    ''' <summary>
    ''' Same resource-reference pattern as RegularStyle, using _FlatStyleKey; chosen when
    ''' SliderTheme is Flat.
    ''' </summary>
    Public Shared ReadOnly FlatStyleProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(FlatStyle),
        GetType(Style),
        GetType(simonSlider),
        New FrameworkPropertyMetadata(
            Nothing,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf FlatStyleChanged))
    Public Property FlatStyle As Style
        Get
            Return CType(GetValue(FlatStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(FlatStyleProperty, value)
        End Set
    End Property
    Private Shared Sub FlatStyleChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TypeOf d IsNot simonSlider Then Return
        ' ReSharper disable once UnusedVariable
        Dim _ctrl As simonSlider = CType(d, simonSlider)

    End Sub


End Class
