' Binds a MahApps RangeSlider to two groups of data configurations, one for the lower thumb and
' one for the upper. On Loaded the control reads its text bounds with the viewer culture and
' resolves the pipe-separated target names from the shared cache. It then subscribes to the first
' configuration of each group and copies their last values, clamped, into SliderValueLower and
' SliderValueUpper. When a drag ends or a reset button is pressed, DragAndDropHandler posts the
' chosen pair through the websocket sender to every configuration in each group. Thumb-change
' events only cache values, Unloaded detaches the configuration handlers, and a later Loaded
' reattaches them without parsing the targets again.
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports OxyPlot
Imports OxyPlot.Annotations
Imports OxyPlot.Axes
Imports OxyPlot.Series
Imports OxyPlot.Wpf
Imports SiMon_Classes
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Range slider bound to a start and an end data configuration
''' </summary>
Public Class simonRangeSlider
    Inherits SimonControlBase

    ''' <summary>
    ''' Every configuration named in TargetDataKonfigsStart that was found in the cache; PostDK
    ''' writes the lower value to all of them, not only to the observed one.
    ''' </summary>
    Private ReadOnly _DataKonfigsStart As List(Of clsDataKonfig) = New List(Of clsDataKonfig)
    ''' <summary>
    ''' Every configuration named in TargetDataKonfigsEnd that was found in the cache; it receives
    ''' the upper value in DragAndDropHandler.
    ''' </summary>
    Private ReadOnly _DataKonfigsEnd As List(Of clsDataKonfig) = New List(Of clsDataKonfig)
    ''' <summary>
    ''' Taken from the cache in Control_Loaded before the target lists are filled, so it is assigned
    ''' whenever PostDK has any target to post to.
    ''' </summary>
    Private _WebsocketSender As IViewerWebsocketSender

    Private _UpdateDataKonfig As clsDataKonfig

    ''' <summary>
    ''' The first start configuration, whose changes drive the lower thumb. Together with the upper
    ''' field, a non-Nothing pair tells Control_Loaded that targets were already resolved, so a
    ''' reload only refreshes and resubscribes.
    ''' </summary>
    Private _UpdateDataKonfigLower As clsDataKonfig = Nothing
    Private _UpdateDataKonfigUpper As clsDataKonfig = Nothing
    ''' <summary>
    ''' Last lower and upper thumb positions reported by the slider events; a reset button sends the
    ''' opposite thumb's cached value alongside the reset bound.
    ''' </summary>
    Private _LatestSliderValueLower As Double
    Private _LatestSliderValueUpper As Double

    ''' <summary>
    ''' Resource keys looked up dynamically in the constructor, so RegularStyle and RegularAltStyle
    ''' follow the resource dictionaries instead of being copied once.
    ''' </summary>
    Private Const _RegularStyleKey = "MahApps.Styles.RangeSlider.Win10"
    Private Const _RegularAltStyleKey = "MahApps.Styles.RangeSlider"


    ''' <summary>
    ''' Style applied to the slider, chosen from the three style properties in Control_Loaded
    ''' according to SliderTheme. The setter raises the change notification on every assignment,
    ''' even when the same style is set again.
    ''' </summary>
    Public Property SliderThemeStyle As Style
        Get
            Return _SliderThemeStyle
        End Get
        Set(value As Style)
            _SliderThemeStyle = value
            RaisePropertyChanged("SliderThemeStyle")
        End Set
    End Property

    Private _SliderThemeStyle As Style

    ''' <summary>
    ''' Displayed thumb values. Data updates write them clamped to [Minimum, Maximum], while
    ''' DragAndDropHandler writes the value it just posted.
    ''' </summary>
    Public Property SliderValueUpper As Double
        Get
            Return _SliderValueUpper
        End Get
        Set(value As Double)
            SetProperty(_SliderValueUpper, value)
        End Set
    End Property

    Private _SliderValueUpper As Double

    Public Property SliderValueLower As Double
        Get
            Return _SliderValueLower
        End Get
        Set(value As Double)
            SetProperty(_SliderValueLower, value)
        End Set
    End Property

    Private _SliderValueLower As Double

    ''' <summary>
    ''' Numeric bounds used for clamping incoming values and as the values sent by the reset
    ''' buttons; they stay in source order even when the display is reversed.
    ''' </summary>
    Public Property Minimum As Double
        Get
            Return _Minimum
        End Get
        Set(value As Double)
            SetProperty(_Minimum, value)
        End Set
    End Property

    Private _Minimum As Double

    Public Property Maximum As Double
        Get
            Return _Maximum
        End Get
        Set(value As Double)
            SetProperty(_Maximum, value)
        End Set
    End Property

    Private _Maximum As Double
    ''' <summary>
    ''' Bounds as shown on the slider: equal to Minimum and Maximum normally, and swapped when
    ''' IsDirectionReversed is set, so the larger value appears at the minimum end.
    ''' </summary>
    Public Property DisplayMinimum As Double
        Get
            Return _DisplayMinimum
        End Get
        Set(value As Double)
            SetProperty(_DisplayMinimum, value)
        End Set
    End Property

    Private _DisplayMinimum As Double

    Public Property DisplayMaximum As Double
        Get
            Return _DisplayMaximum
        End Get
        Set(value As Double)
            SetProperty(_DisplayMaximum, value)
        End Set
    End Property

    Private _DisplayMaximum As Double

    ''' <summary>
    ''' A single collection that is cleared and refilled by TicksChanged and never replaced, as its
    ''' ReadOnly declaration requires.
    ''' </summary>
    Public ReadOnly Property TickCollection As DoubleCollection = New DoubleCollection
    ''' <summary>
    ''' Subscribes to its own PropertyChanged and to Loaded and Unloaded, then links RegularStyle
    ''' and RegularAltStyle to the MahApps resource keys. FlatStyle gets no resource reference here,
    ''' so it stays Nothing unless it is set from outside.
    ''' </summary>
    Public Sub New()

        AddHandler PropertyChanged, AddressOf ControlPropertyChangedHandler
        AddHandler Loaded, AddressOf Control_Loaded
        AddHandler Unloaded, AddressOf Control_Unloaded

        SetResourceReference(RegularStyleProperty, _RegularStyleKey)
        SetResourceReference(RegularAltStyleProperty, _RegularAltStyleKey)
    End Sub

    Public Property StartValue() As String
        Get
            Return CStr(GetValue(StartValueProperty))
        End Get
        Set(ByVal value As String)
            SetValue(StartValueProperty, value)
        End Set
    End Property

    Public Shared ReadOnly StartValueProperty As DependencyProperty _
    = DependencyProperty.Register("StartValue", GetType(String),
                                    GetType(simonRangeSlider),
                                    New FrameworkPropertyMetadata("",
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf StartValueChanged)))

    Private Shared Sub StartValueChanged(ByVal d As DependencyObject,
                                   ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property MinValue() As String
        Get
            Return CStr(GetValue(MinValueProperty))
        End Get
        Set(ByVal value As String)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Lower bound as text. Its default is parsed with the viewer culture like any other value, so
    ''' whether it yields a number depends on that culture.
    ''' </summary>
    Public Shared ReadOnly MinValueProperty As DependencyProperty _
            = DependencyProperty.Register("MinValue", GetType(String),
                                          GetType(simonRangeSlider),
                                          New FrameworkPropertyMetadata("0,0",
                                                                        FrameworkPropertyMetadataOptions.AffectsRender,
                                                                        New PropertyChangedCallback(AddressOf MinValueChanged)))

    ''' <summary>
    ''' Parses the new text and, on success, sets Minimum and the display end that matches the
    ''' current direction. For example, with IsDirectionReversed set, a MinValue of "10" gives
    ''' Minimum 10 and DisplayMaximum 10. Text that does not parse leaves both unchanged. The swap
    ''' is applied only when a bound is set here or in Control_Loaded, not when IsDirectionReversed
    ''' changes later.
    ''' </summary>
    Private Shared Sub MinValueChanged(ByVal d As DependencyObject,
                                       ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)
            Dim value As String = CStr(e.NewValue)
            Dim doubleValue As Double = 0.0#
            If TryParseDoubleForViewerCulture(value, doubleValue) Then
                c.Minimum = doubleValue
                If c.IsDirectionReversed Then
                    c.DisplayMaximum = doubleValue
                Else
                    c.DisplayMinimum = doubleValue
                End If
            End If
        End If
    End Sub

    Public Property MaxValue() As String
        Get
            Return CStr(GetValue(MaxValueProperty))
        End Get
        Set(ByVal value As String)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxValueProperty As DependencyProperty _
        = DependencyProperty.Register("MaxValue", GetType(String),
                                      GetType(simonRangeSlider),
                                      New FrameworkPropertyMetadata("100,0",
                                                                    FrameworkPropertyMetadataOptions.AffectsRender,
                                                                    New PropertyChangedCallback(AddressOf MaxValueChanged)))

    ''' <summary>
    ''' Mirror of MinValueChanged: a parsed value becomes Maximum and DisplayMaximum normally, or
    ''' DisplayMinimum when reversed. For example, "50" reversed gives Maximum 50 and DisplayMinimum
    ''' 50.
    ''' </summary>
    Private Shared Sub MaxValueChanged(ByVal d As DependencyObject,
                                       ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)
            Dim value As String = CStr(e.NewValue)
            Dim doubleValue As Double = 0.0#
            If TryParseDoubleForViewerCulture(value, doubleValue) Then
                c.Maximum = doubleValue
                If c.IsDirectionReversed Then
                    c.DisplayMinimum = doubleValue
                Else
                    c.DisplayMaximum = doubleValue
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pipe-separated names of the configurations that receive the lower value. It is read only by
    ''' the first Control_Loaded that resolves both groups; later changes are not picked up, because
    ''' the reload path exits before parsing.
    ''' </summary>
    Public Property TargetDataKonfigsStart() As String
        Get
            Return CStr(GetValue(TargetDataKonfigsStartProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigsStartProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TargetDataKonfigsStartProperty As DependencyProperty _
    = DependencyProperty.Register("TargetDataKonfigsStart", GetType(String),
                                    GetType(simonRangeSlider),
                                    New FrameworkPropertyMetadata("",
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf TargetDataKonfigsStartChanged)))

    Private Shared Sub TargetDataKonfigsStartChanged(ByVal d As DependencyObject,
                                               ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Pipe-separated names of the configurations that receive the upper value, read under the same
    ''' rule as TargetDataKonfigsStart.
    ''' </summary>
    Public Property TargetDataKonfigsEnd() As String
        Get
            Return CStr(GetValue(TargetDataKonfigsEndProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigsEndProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TargetDataKonfigsEndProperty As DependencyProperty _
    = DependencyProperty.Register("TargetDataKonfigsEnd", GetType(String),
                                    GetType(simonRangeSlider),
                                    New FrameworkPropertyMetadata("",
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf TargetDataKonfigsEndChanged)))

    Private Shared Sub TargetDataKonfigsEndChanged(ByVal d As DependencyObject,
                                     ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property ShowMinMax() As Boolean
        Get
            Return CBool(GetValue(ShowMinMaxProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowMinMaxProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowMinMaxProperty As DependencyProperty _
    = DependencyProperty.Register("ShowMinMax", GetType(Boolean),
                                    GetType(simonRangeSlider),
                                    New FrameworkPropertyMetadata(True,
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf ShowMinMaxChanged)))

    Private Shared Sub ShowMinMaxChanged(ByVal d As DependencyObject,
                                         ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)
        End If
    End Sub

    Public Property IsDirectionReversed() As Boolean
        Get
            Return CBool(GetValue(IsDirectionReversedProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsDirectionReversedProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsDirectionReversedProperty As DependencyProperty _
    = DependencyProperty.Register("IsDirectionReversed", GetType(Boolean),
                                    GetType(simonRangeSlider),
                                    New FrameworkPropertyMetadata(False,
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf IsDirectionReversedChanged)))

    Private Shared Sub IsDirectionReversedChanged(ByVal d As DependencyObject,
                                         ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)
        End If
    End Sub

    ''' <summary>
    ''' Space-separated tick positions in viewer-culture number format, turned into TickCollection
    ''' by TicksChanged.
    ''' </summary>
    Public Property Ticks() As String
        Get
            Return CStr(GetValue(TicksProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TicksProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TicksProperty As DependencyProperty _
    = DependencyProperty.Register("Ticks", GetType(String),
                                    GetType(simonRangeSlider),
                                    New FrameworkPropertyMetadata("",
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf TicksChanged)))

    ''' <summary>
    ''' Parses each space-separated token and keeps only the ones that parse. For example, "0 25 abc
    ''' 100" gives ticks 0, 25 and 100. If the text is empty or no token parses, the existing ticks
    ''' stay as they are, so clearing this property does not clear the collection.
    ''' </summary>
    Private Shared Sub TicksChanged(ByVal d As DependencyObject,
                                     ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim slider As simonRangeSlider = CType(d, simonRangeSlider)
            Dim value As String = CStr(e.NewValue)

            If String.IsNullOrWhiteSpace(value) Then Exit Sub
            Dim tickValues As New List(Of Double)
            Dim parts = value.Split(" "c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
            For Each part As String In parts
                Dim doubleValue As Double = 0.0#
                If TryParseDoubleForViewerCulture(part, doubleValue) Then tickValues.Add(doubleValue)
            Next
            ' The check comes before Clear, so a value with no valid numbers cannot wipe out a
            ' working tick set.
            If tickValues.Count = 0 Then Exit Sub

            slider.TickCollection.Clear()
            For Each tickValue As Double In tickValues
                slider.TickCollection.Add(tickValue)
            Next
        End If
    End Sub

    Public Property IsSnapToTickEnabled() As Boolean
        Get
            Return CBool(GetValue(IsSnapToTickEnabledProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSnapToTickEnabledProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsSnapToTickEnabledProperty As DependencyProperty _
    = DependencyProperty.Register("IsSnapToTickEnabled", GetType(Boolean),
                                    GetType(simonRangeSlider),
                                    New FrameworkPropertyMetadata(False,
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf IsSnapToTickEnabledChanged)))

    Private Shared Sub IsSnapToTickEnabledChanged(ByVal d As DependencyObject,
                                             ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)
        End If
    End Sub

    Public Property TickPlacement() As Primitives.TickPlacement
        Get
            Return CStr(GetValue(TickPlacementProperty))
        End Get
        Set(ByVal value As Primitives.TickPlacement)
            SetValue(TickPlacementProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TickPlacementProperty As DependencyProperty _
    = DependencyProperty.Register("TickPlacement", GetType(Primitives.TickPlacement), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata(Primitives.TickPlacement.None, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TickPlacementChanged)))

    Private Shared Sub TickPlacementChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)
        End If
    End Sub

    Public Property TickFrequency() As Double
        Get
            Return CDbl(GetValue(TickFrequencyProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(TickFrequencyProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TickFrequencyProperty As DependencyProperty _
    = DependencyProperty.Register("TickFrequency", GetType(Double),
                                     GetType(simonRangeSlider),
                                     New FrameworkPropertyMetadata(0.0#,
                                                                   FrameworkPropertyMetadataOptions.AffectsRender,
                                                                   New PropertyChangedCallback(AddressOf TickFrequencyChanged)))

    Private Shared Sub TickFrequencyChanged(ByVal d As DependencyObject,
                                        ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)

        End If
    End Sub

    Public Property AutoToolTipPlacement() As Primitives.AutoToolTipPlacement
        Get
            Return CType(GetValue(AutoToolTipPlacementProperty), Primitives.AutoToolTipPlacement)
        End Get
        Set(ByVal value As Primitives.AutoToolTipPlacement)
            SetValue(AutoToolTipPlacementProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AutoToolTipPlacementProperty As DependencyProperty _
    = DependencyProperty.Register("AutoToolTipPlacement", GetType(Primitives.AutoToolTipPlacement), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata(Primitives.AutoToolTipPlacement.TopLeft, FrameworkPropertyMetadataOptions.AffectsRender,
                                     New PropertyChangedCallback(AddressOf AutoToolTipPlacementChanged)))

    Private Shared Sub AutoToolTipPlacementChanged(ByVal d As DependencyObject,
                                                ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)
        End If
    End Sub

    ''' <summary>
    ''' Selects which of RegularStyle, RegularAltStyle or FlatStyle becomes SliderThemeStyle; the
    ''' choice is made once, in Control_Loaded, after the targets resolve.
    ''' </summary>
    Public Property SliderTheme As SliderTheme
        Get
            Return CType(GetValue(SliderThemeProperty), SliderTheme)
        End Get
        Set(ByVal value As SliderTheme)
            SetValue(SliderThemeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SliderThemeProperty As DependencyProperty _
    = DependencyProperty.Register("SliderTheme", GetType(SimonVis.SliderTheme), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata(SimonVis.SliderTheme.Regular, FrameworkPropertyMetadataOptions.AffectsRender,
                                     New PropertyChangedCallback(AddressOf SliderThemeChanged)))

    Private Shared Sub SliderThemeChanged(ByVal d As DependencyObject,
                                                ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)

        End If
    End Sub

    Public Property RegularStyle As Style
        Get
            Return CType(GetValue(RegularStyleProperty), Style)
        End Get
        Set(ByVal value As Style)
            SetValue(RegularStyleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RegularStyleProperty As DependencyProperty _
    = DependencyProperty.Register("RegularStyle", GetType(Style), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata(DefaultValue:=Nothing, FrameworkPropertyMetadataOptions.AffectsRender,
                                     New PropertyChangedCallback(AddressOf RegularStyleChanged)))

    Private Shared Sub RegularStyleChanged(ByVal d As DependencyObject,
                                                ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)
        End If
    End Sub

    Public Property RegularAltStyle As Style
        Get
            Return CType(GetValue(RegularAltStyleProperty), Style)
        End Get
        Set(ByVal value As Style)
            SetValue(RegularAltStyleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RegularAltStyleProperty As DependencyProperty _
    = DependencyProperty.Register("RegularAltStyle", GetType(Style), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata(DefaultValue:=Nothing, FrameworkPropertyMetadataOptions.AffectsRender,
                                     New PropertyChangedCallback(AddressOf RegularAltStyleChanged)))

    Private Shared Sub RegularAltStyleChanged(ByVal d As DependencyObject,
                                                ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)
        End If
    End Sub

    Public Property FlatStyle As Style
        Get
            Return CType(GetValue(FlatStyleProperty), Style)
        End Get
        Set(ByVal value As Style)
            SetValue(FlatStyleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FlatStyleProperty As DependencyProperty _
    = DependencyProperty.Register("FlatStyle", GetType(Style), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata(DefaultValue:=Nothing, FrameworkPropertyMetadataOptions.AffectsRender,
                                     New PropertyChangedCallback(AddressOf FlatStyleChanged)))

    Private Shared Sub FlatStyleChanged(ByVal d As DependencyObject,
                                                ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If (TypeOf d Is simonRangeSlider) Then
            Dim c As simonRangeSlider = CType(d, simonRangeSlider)
        End If
    End Sub

    ''' <summary>
    ''' Splits the text on "|", trimming entries and dropping empty ones, then looks each name up in
    ''' the shared cache dictionary. For example, "A | B ||C" gives the lookups A, B and C. Names
    ''' that are not found are logged and skipped, so the result can be shorter than the name list
    ''' or empty. It never returns Nothing.
    ''' </summary>
    Private Function ParseDataKonfigs(targetDKs As String) As List(Of clsDataKonfig)
        If String.IsNullOrWhiteSpace(targetDKs) Then Return New List(Of clsDataKonfig)
        Dim dKsStr = targetDKs.Split("|"c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
        If dKsStr Is Nothing Then Return New List(Of clsDataKonfig)
        If dKsStr.Count = 0 Then Return New List(Of clsDataKonfig)

        Dim ReturnListKonfigs As New List(Of clsDataKonfig)

        For Each item As String In dKsStr
            Dim resultdk As clsDataKonfig = Nothing
            Dim ResultKonfig As Boolean = CacheInstance.NewDKCacheDictionary.TryGetValue(item, resultdk)
            If Not ResultKonfig Then
                LogControl($"Could not find DK {item}")
                Continue For
            Else
                ReturnListKonfigs.Add(resultdk)
            End If
        Next

        Return ReturnListKonfigs
    End Function

    ''' <summary>
    ''' Runs on every Loaded. The first successful run resolves the targets and subscribes; later
    ''' runs only refresh and resubscribe, because Control_Unloaded removed the handlers.
    ''' </summary>
    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)

        ' Both observed configurations exist only after a full earlier run, so UpdateSliderValue
        ' can safely dereference them here.
        If _UpdateDataKonfigUpper IsNot Nothing And _UpdateDataKonfigLower IsNot Nothing Then
            UpdateSliderValue()
            AddHandler _UpdateDataKonfigUpper.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
            AddHandler _UpdateDataKonfigLower.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
            Exit Sub
        End If

        ' Without the cache there is no sender and no configuration lookup, so the control keeps
        ' its defaults and nothing is subscribed.
        Dim sCache = CacheInstance
        If sCache Is Nothing Then Exit Sub
        _WebsocketSender = sCache.WebsocketSender

        ' Read with the viewer culture, as the MinValue and MaxValue callbacks do; text that does
        ' not parse keeps the current bounds.
        Dim minDouble, maxDouble As Double
        ' If MinValue does not parse, the current Minimum is kept, and likewise for MaxValue; the
        ' display bounds are then set from the same pair. For example, with bounds 0 and 100 and
        ' IsDirectionReversed set, DisplayMinimum becomes 100 and DisplayMaximum 0.
        If Not TryParseDoubleForViewerCulture(MinValue, minDouble) Then minDouble = Minimum
        If Not TryParseDoubleForViewerCulture(MaxValue, maxDouble) Then maxDouble = Maximum
        Minimum = minDouble
        Maximum = maxDouble

        If IsDirectionReversed Then
            DisplayMinimum = maxDouble
            DisplayMaximum = minDouble
        Else
            DisplayMinimum = minDouble
            DisplayMaximum = maxDouble
        End If

        Dim targetDKsStart = ParseDataKonfigs(TargetDataKonfigsStart)
        Dim targetDKsEnd = ParseDataKonfigs(TargetDataKonfigsEnd)

        ' Both groups must have at least one resolved configuration. Otherwise the method stops
        ' before subscribing and before the theme selection, so SliderThemeStyle is not assigned
        ' by this control.
        If targetDKsStart.Count = 0 OrElse targetDKsEnd.Count = 0 Then Exit Sub

        ' Clear before AddRange keeps each list holding exactly the configurations resolved in
        ' this pass.
        _DataKonfigsStart.Clear()
        _DataKonfigsStart.AddRange(targetDKsStart)
        _DataKonfigsEnd.Clear()
        _DataKonfigsEnd.AddRange(targetDKsEnd)

        ' Observe the first start datakonfig
        _UpdateDataKonfigLower = targetDKsStart.Item(0)
        AddHandler _UpdateDataKonfigLower.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler

        LogControl($"Found and set datakonfig {_UpdateDataKonfigLower.sName} as update datakonfig (Lower)")

        ' Observe the first end datakonfig
        _UpdateDataKonfigUpper = targetDKsEnd.Item(0)
        AddHandler _UpdateDataKonfigUpper.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler

        LogControl($"Found and set datakonfig {_UpdateDataKonfigUpper.sName} as update datakonfig (Upper)")

        ' Maps the theme value to one of the three style properties. Any value not listed falls
        ' back to RegularAltStyle.
        Select Case SliderTheme
            Case SimonVis.SliderTheme.Regular
                SliderThemeStyle = RegularStyle
            Case SimonVis.SliderTheme.RegularAlternative
                SliderThemeStyle = RegularAltStyle
            Case SimonVis.SliderTheme.Flat
                SliderThemeStyle = FlatStyle
            Case Else
                SliderThemeStyle = RegularAltStyle
        End Select

        ' Pulls the current configuration values right away, so the thumbs show data before the
        ' first change notification arrives.
        UpdateSliderValue()

    End Sub

    ''' <summary>
    ''' Detaches the data handlers so configuration changes stop updating a control that is not
    ''' loaded. The fields stay set, which lets the next Loaded take the short reattach path.
    ''' </summary>
    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)
        If _UpdateDataKonfigLower IsNot Nothing Then RemoveHandler _UpdateDataKonfigLower.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
        If _UpdateDataKonfigUpper IsNot Nothing Then RemoveHandler _UpdateDataKonfigUpper.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler

    End Sub

    ''' <summary>
    ''' Copies the last value of each observed configuration into the matching thumb, as a Double,
    ''' clamped to [Minimum, Maximum]. For example, with bounds 0 and 100, an integer last value of
    ''' 120 shows as 100 and -5 shows as 0. Math.Clamp requires Minimum not to exceed Maximum. Both
    ''' observed fields must be set before this is called.
    ''' </summary>
    Private Sub UpdateSliderValue()

        Dim useDKlower = _UpdateDataKonfigLower
        Dim useDKupper = _UpdateDataKonfigUpper

        Dim LastValue As Double = 0.0#
        Dim LastValueClamped As Double

        Select Case useDKlower.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Integer
                LastValue = CDbl(useDKlower.lastvalueint)
            Case clsDataKonfig.DataKonfigTyp._Numeric
                LastValue = useDKlower.lastvaluenumeric
            Case Else
                ' A lower configuration that is neither integer nor numeric ends the method here,
                ' so the upper thumb is not refreshed either.
                Exit Sub
        End Select
        LastValueClamped = Math.Clamp(LastValue, Minimum, Maximum)
        SliderValueLower = LastValueClamped

        Select Case useDKupper.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Integer
                LastValue = CDbl(useDKupper.lastvalueint)
            Case clsDataKonfig.DataKonfigTyp._Numeric
                LastValue = useDKupper.lastvaluenumeric
            Case Else
                Exit Sub
        End Select
        ' Clamping uses the source-order bounds, not the display bounds, so reversing the
        ' direction does not change the clamped value.
        LastValueClamped = Math.Clamp(LastValue, Minimum, Maximum)
        SliderValueUpper = LastValueClamped

    End Sub

    Private Sub ControlPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)


    End Sub

    ''' <summary>
    ''' Any property change on either observed configuration refreshes both thumbs, whichever
    ''' property changed.
    ''' </summary>
    Private Sub DataKonfigPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        UpdateSliderValue()
    End Sub

    ''' <summary>
    ''' Only records the position. Nothing is posted while the thumb moves; posting waits for
    ''' DragAndDropHandler.
    ''' </summary>
    Protected Sub Slider_UpperValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        _LatestSliderValueUpper = e.NewValue
    End Sub

    Protected Sub Slider_LowerValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        _LatestSliderValueLower = e.NewValue
    End Sub

    ''' <summary>
    ''' Posts one lower and upper pair to the target groups. A Button named "LowerButton" sends
    ''' Minimum with the cached upper value; any other Button sends Maximum with the cached lower
    ''' value. Any other sender is treated as the RangeSlider, and its current thumb values are
    ''' sent.
    ''' </summary>
    Protected Sub DragAndDropHandler(sender As Object, e As EventArgs)

        Dim valueToSendLower As Double
        Dim valueToSendUpper As Double

        ' The comparison uses the exact runtime type, so only a plain Button takes the reset
        ' branch.
        If sender.GetType Is GetType(Button) Then
            If CType(sender, Button).Name = "LowerButton" Then
                valueToSendLower = Minimum
                valueToSendUpper = _LatestSliderValueUpper
            Else
                valueToSendUpper = Maximum
                valueToSendLower = _LatestSliderValueLower
            End If
        Else
            With CType(sender, RangeSlider)
                valueToSendLower = .LowerValue
                valueToSendUpper = .UpperValue
            End With
        End If

        LogControl($"Sending value: {valueToSendLower} and {valueToSendUpper}")

        ' Each group is posted before its displayed value is set, so the shown values match what
        ' was just sent.
        PostDK(valueToSendLower, _DataKonfigsStart)
        SliderValueLower = valueToSendLower
        PostDK(valueToSendUpper, _DataKonfigsEnd)
        SliderValueUpper = valueToSendUpper

    End Sub

    ''' <summary>
    ''' Posts the value to every target. Integer targets get CInt of the value, which uses banker's
    ''' rounding, so 2.5 becomes "2" and 3.5 becomes "4"; numeric targets get the Double itself.
    ''' Targets of any other type are skipped without logging.
    ''' </summary>
    Private Sub PostDK(value As Double, targets As List(Of clsDataKonfig))
        For Each item As clsDataKonfig In targets
            Select Case item.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Integer
                    Dim intValue As Integer = CInt(value)
                    _WebsocketSender.PostDKToWebsocket(item, intValue.ToString, "")
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    _WebsocketSender.PostDKToWebsocket(item, value, "")
                Case Else
                    Continue For
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Moves only the displayed upper thumb to Maximum; nothing is posted from here.
    ''' </summary>
    Protected Sub SetMaximumHandler(sender As Object, e As RoutedEventArgs)
        SliderValueUpper = Maximum
    End Sub

    ''' <summary>
    ''' Moves only the displayed lower thumb to Minimum without posting; the reset value reaches the
    ''' configurations only through DragAndDropHandler.
    ''' </summary>
    Protected Sub SetMinimumHandler(sender As Object, e As RoutedEventArgs)
        SliderValueLower = Minimum
    End Sub

End Class
