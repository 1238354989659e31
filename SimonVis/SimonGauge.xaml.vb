' A WPF gauge control that shows a numeric value on a 240-degree arc and lets the user pick a new
' value with an arc slider. Values arrive as text through Value, either set directly or copied
' from the shared cache when TargetDataKonfig changes. ValuePropertyChanged parses that text,
' clamps it between the cached bounds and stores a 0..240 position in GaugeValue, also copying it
' into EditSliderValue while the slider is visible. The bounds come from the MinValue and MaxValue
' strings, and ActiveColors can set them through ActiveColorSegments. Releasing the mouse on the
' pointer grid turns the slider position back into a value and posts it through the cache's
' websocket sender.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports SiMon_Classes
Imports PelroVan.WPF.Core
Imports SiMon_Languages.Resources

''' <summary>
''' Of its dependency properties, exactly six callbacks do work: TargetDataKonfig, Value, MinValue,
''' MaxValue, ActiveColors and ActiveColorSegments. Every other change callback is empty. Changing
''' the bounds only updates the private fields below, so the arc is recomputed on the next Value
''' change, not when MinValue or MaxValue is set.
''' </summary>
Public Class SimonGauge
    Inherits SimonControlBase


    ''' <summary>
    ''' _MinValueIsSet and _MinValue hold the last MinValue that parsed. While the flag is False,
    ''' ValuePropertyChanged uses 0 as the minimum whatever _MinValue holds. WPF does not run a
    ''' change callback for a property's default, so the default text "0.0" never sets the flag.
    ''' </summary>
    Private _MinValueIsSet As Boolean
    Private _MinValue As Double

    ''' <summary>
    ''' Same scheme for the maximum, but the fallback in ValuePropertyChanged is 100, not the 1
    ''' stored here on failure or the "1.0" property default. For example, with MaxValue never
    ''' assigned, a Value of 50 maps to position 120.
    ''' </summary>
    Private _MaxValueIsSet As Boolean
    Private _MaxValue As Double

    Public Sub New()

        Me.InitializeComponent()

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Key into CacheInstance.NewDKCacheDictionary naming the data configuration this gauge shows
    ''' and posts to.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register(
        "TargetDataKonfig", GetType(String),
        GetType(SimonGauge), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDataKonfigChanged))

    Public Property TargetDataKonfig As String
        Get
            Return GetValue(TargetDataKonfigProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Copies the cached entry's LastValue into Value, which runs ValuePropertyChanged and moves
    ''' the arc. Nothing happens before CacheInstance exists or when the key is absent; an unknown
    ''' key leaves the previous Value in place.
    ''' </summary>
    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim gauge As SimonGauge = DirectCast(d, SimonGauge)
            Dim targetKonfig As clsDataKonfig = Nothing

            If gauge.CacheInstance Is Nothing Then
                Return
            End If

            Dim res As Boolean = gauge.CacheInstance.NewDKCacheDictionary.TryGetValue(CStr(e.NewValue), targetKonfig)
            If res Then
                gauge.Value = targetKonfig.LastValue
                gauge.RaisePropertyChanged("Value")
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Display value as text, default "0"; ValuePropertyChanged parses it again on every change.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register(
         "Value", GetType(String),
         GetType(SimonGauge), New FrameworkPropertyMetadata("0", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ValuePropertyChanged))

    Public Property Value As String
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ValueProperty, value)
            RaisePropertyChanged("value")
        End Set
    End Property

    ''' <summary>
    ''' Turns the Value text into a 0..240 arc position. Text that Double.TryParse rejects, such as
    ''' "abc", leaves currentValue at -120, which is then clamped like any number; with the fallback
    ''' bounds 0 and 100 that gives position 0.
    ''' </summary>
    Private Shared Sub ValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim gauge As SimonGauge = DirectCast(d, SimonGauge)

            ' Aktuellen Wert aus dem Property holen
            Dim currentValue As Double = -120 ' Default-Wert
            Dim minValue As Double = 0 ' Min-Wert
            Dim maxValue As Double = 100 ' Max-Wert

            Dim angle As Double? = -120
            Dim useActiveColorSegments As Boolean = gauge.UseActiveColorSegments

            Dim newVal As Double = 0 'Default-Wert
            ' Double.TryParse without a culture argument uses the current culture, while the
            ' bounds go through TryParseDoubleForViewerCulture. A Value and a bound written the
            ' same way can therefore parse differently when those cultures differ.
            If Double.TryParse(gauge.Value, newVal) Then
                currentValue = newVal
            End If

            'Min
            If gauge._MinValueIsSet Then
                ' Parsed bounds replace the 0 and 100 fallbacks only when their flags are set, so
                ' a MinValue that failed to parse reverts to 0 here.
                minValue = gauge._MinValue
            End If

            'max
            If gauge._MaxValueIsSet Then
                maxValue = gauge._MaxValue
            End If

            ' Nothing comes back only when the minimum is not below the maximum, and GaugeValue
            ' then keeps its previous position.
            angle = DisplayValueToAngle(currentValue, minValue, maxValue)

            ' Prüfen, ob ein gültiger Wert zurückgegeben wurde
            If angle.HasValue Then
                gauge.GaugeValue = angle.Value

                ' The slider copy is refreshed only while the slider is visible. If it is shown
                ' later, it keeps its old EditSliderValue until the next Value change.
                If gauge.EditSliderVis = Visibility.Visible Then
                    ' The 0..240 position goes through GetAngleReverse with the pair 120 and -120.
                    ' Pointer_Grid_MouseLeftButtonUp reads an angle back with
                    ' ArcSliderHelper.GetAngle and the same pair.
                    Dim offsetedAngle = ArcSliderHelper.GetAngleReverse(angle.Value, 120, -120)
                    gauge.EditSliderValue = offsetedAngle
                End If

            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so a failed update leaves GaugeValue and
            ' EditSliderValue as they were.
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clamps currentValue into [minValue, maxValue] and scales it linearly onto 0..240, the
    ''' positions of the arc and its slider.
    ''' </summary>
    Private Shared Function DisplayValueToAngle(ByVal currentValue As Double, ByVal minValue As Double, ByVal maxValue As Double) As Nullable(Of Double)

        Dim retVal As Double = 0
        Try

            'prove check min/max
            If minValue >= maxValue Then
                ' Equal or inverted bounds would give a zero or negative width. For example, min 5
                ' and max 5 log the message and return Nothing.
                Logging.LogInfo(String.Format(simon_gauge_minval_bigger_maxval, minValue, maxValue))
                Return Nothing
            End If

            'Value checken min/max
            If currentValue >= maxValue Then
                ' Clamping keeps the result inside 0..240, so the arc never runs past either end.
                currentValue = maxValue
            End If

            If currentValue <= minValue Then
                currentValue = minValue
            End If

            'calculate angle, we have all values

            ' Gesamtbreite berechnen
            Dim rangeWidth = maxValue - minValue

            ' Example with min 0 and max 100: 25 gives 60, 150 clamps to 100 and gives 240, -5
            ' clamps to 0 and gives 0.
            retVal = ((currentValue - minValue) / (rangeWidth)) * 240

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Maps currVal from minVal..maxVal onto -120..120 with the same linear rule; with the default
    ''' bounds the mapping returns its input, e.g. 60 gives (180/240)*240-120 = 60. A currVal at or
    ''' above maxVal returns Nothing, so 120 itself is not converted.
    ''' </summary>
    Private Shared Function AngleToDisplayValue(ByVal currVal As Double, Optional ByVal minVal As Double = -120, Optional ByVal maxVal As Double = 120) As Nullable(Of Double)

        Dim retVal As Double = 0

        Try

            'prove check min/max
            If (currVal >= maxVal) Then
                Logging.LogInfo(String.Format(simon_gauge_minval_bigger_maxval, minVal, maxVal))
                Return Nothing
            End If

            ' Gesamtbreite berechnen       
            Dim maxAngleWidth As Double = maxVal - minVal ' Gesamtbreite des Bereichs
            retVal = (((currVal - minVal) / (maxAngleWidth))) * 240 - 120

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Arc position in 0..240, written by ValuePropertyChanged. It holds the -120 default until the
    ''' first Value change that yields a position.
    ''' </summary>
    Public Shared ReadOnly GaugeValueProperty As DependencyProperty = DependencyProperty.Register(
         "GaugeValue", GetType(Double),
         GetType(SimonGauge), New FrameworkPropertyMetadata(-120.0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf GaugeValuePropertyChanged))

    Public Property GaugeValue As Double
        Get
            Return GetValue(GaugeValueProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(GaugeValueProperty, value)
            RaisePropertyChanged("GaugeValue")
        End Set
    End Property

    Private Shared Sub GaugeValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)


    End Sub

    ''' <summary>
    ''' Lower bound as text. MinValuePropertyChanged parses it into _MinValue, and
    ''' ActiveColorSegmentsChanged can overwrite it.
    ''' </summary>
    Public Shared ReadOnly MinValueProperty As DependencyProperty = DependencyProperty.Register(
        "MinValue", GetType(String),
        GetType(SimonGauge), New FrameworkPropertyMetadata("0.0", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MinValuePropertyChanged))

    Public Property MinValue As String
        Get
            Return GetValue(MinValueProperty)
        End Get
        Set(ByVal value As String)
            SetValue(MinValueProperty, value)
            RaisePropertyChanged("MinValue")
        End Set
    End Property

    ''' <summary>
    ''' Keeps _MinValueIsSet and _MinValue in step with the text. A null or non-string value, or
    ''' text that TryParseDoubleForViewerCulture rejects, clears the flag and zeroes the field, so
    ''' the gauge falls back to 0 as its minimum.
    ''' </summary>
    Private Shared Sub MinValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim gauge As SimonGauge = TryCast(d, SimonGauge)

            Dim v As Object = e.NewValue

            If v Is Nothing OrElse Not TypeOf v Is String Then
                gauge._MinValueIsSet = False
                gauge._MinValue = 0
                Return
            End If

            Dim s As String = DirectCast(v, String)
            Dim parsed As Double = 0

            If Not TryParseDoubleForViewerCulture(s, parsed) Then
                gauge._MinValueIsSet = False
                gauge._MinValue = 0
                Return
            End If

            gauge._MinValueIsSet = True
            gauge._MinValue = parsed

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Visibility setting for the minimum, collapsed by default; its callback does nothing.
    ''' </summary>
    Public Shared ReadOnly MinValueVisProperty As DependencyProperty = DependencyProperty.Register(
         "MinValueVis", GetType(Visibility),
         GetType(SimonGauge), New FrameworkPropertyMetadata(Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MinValueVisPropertyChanged))

    Public Property MinValueVis As Visibility
        Get
            Return GetValue(MinValueVisProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(MinValueVisProperty, value)
        End Set
    End Property

    Private Shared Sub MinValueVisPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)


    End Sub

    ''' <summary>
    ''' Upper bound as text, parsed by MaxValueChanged. ActiveColorSegmentsChanged writes it from
    ''' the last segment.
    ''' </summary>
    Public Shared ReadOnly MaxValueProperty As DependencyProperty = DependencyProperty.Register(
         "MaxValue", GetType(String),
         GetType(SimonGauge), New FrameworkPropertyMetadata("1.0", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MaxValueChanged))

    Public Property MaxValue As String
        Get
            Return GetValue(MaxValueProperty)
        End Get
        Set(ByVal value As String)
            SetValue(MaxValueProperty, value)
            RaisePropertyChanged("MaxValue")
        End Set
    End Property

    ''' <summary>
    ''' Mirrors MinValuePropertyChanged for the upper bound. On failure _MaxValue is set to 1, but
    ''' the cleared flag makes ValuePropertyChanged use 100.
    ''' </summary>
    Private Shared Sub MaxValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim gauge As SimonGauge = TryCast(d, SimonGauge)

            Dim v As Object = e.NewValue

            If v Is Nothing OrElse Not TypeOf v Is String Then
                gauge._MaxValueIsSet = False
                gauge._MaxValue = 1
                Return
            End If

            Dim s As String = DirectCast(v, String)
            Dim parsed As Double = 0

            If Not TryParseDoubleForViewerCulture(s, parsed) Then
                gauge._MaxValueIsSet = False
                gauge._MaxValue = 1
                Return
            End If

            gauge._MaxValueIsSet = True
            gauge._MaxValue = parsed

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly MaxValueVisProperty As DependencyProperty = DependencyProperty.Register(
         "MaxValueVis", GetType(Visibility),
         GetType(SimonGauge), New FrameworkPropertyMetadata(Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MaxValueVisPropertyChanged))

    Public Property MaxValueVis As Visibility
        Get
            Return GetValue(MaxValueVisProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(MaxValueVisProperty, value)
        End Set
    End Property

    Private Shared Sub MaxValueVisPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Shared ReadOnly ActiveColorProperty As DependencyProperty = DependencyProperty.Register(
         "ActiveColor", GetType(String),
         GetType(SimonGauge), New FrameworkPropertyMetadata("Turquoise", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ActiveColorChanged))

    Public Property ActiveColor As String
        Get
            Return GetValue(ActiveColorProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ActiveColorProperty, value)
        End Set
    End Property

    Private Shared Sub ActiveColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Color specification text. Only text containing "|" becomes segments, so a plain color such
    ''' as the default "Transparent" leaves ActiveColorSegments and the bounds untouched.
    ''' </summary>
    Public Shared ReadOnly ActiveColorsProperty As DependencyProperty = DependencyProperty.Register(
    "ActiveColors", GetType(String),
    GetType(SimonGauge), New FrameworkPropertyMetadata("Transparent", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ActiveColorsChanged))

    Public Property ActiveColors As String
        Get
            Return GetValue(ActiveColorsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ActiveColorsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Parses the text with ColorSegmentHelper.ParseColorSegments and stores the list in
    ''' ActiveColorSegments, whose callback then rewrites MinValue and MaxValue. The chain runs
    ''' ActiveColors, then ActiveColorSegments, then MinValue and MaxValue, then the cached bound
    ''' fields. A null value fails at Contains and is only logged.
    ''' </summary>
    Private Shared Sub ActiveColorsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Den Wert aus ActiveColors abrufen
            Dim activeColorString As String = CStr(d.GetValue(ActiveColorsProperty))

            If activeColorString.Contains("|") Then
                ' Farbsegmente parsen
                Dim segments As List(Of ActiveColorSegment) = ColorSegmentHelper.ParseColorSegments(activeColorString)

                ' ActiveColorSegments überschreiben
                d.SetValue(ActiveColorSegmentsProperty, segments)
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The default list is created once in the metadata and is shared by each gauge that has not
    ''' been given its own list. WPF reports a change only when a different list reference is
    ''' stored, so adding items to the current list does not run the callback.
    ''' </summary>
    Public Shared ReadOnly ActiveColorSegmentsProperty As DependencyProperty = DependencyProperty.Register(
        "ActiveColorSegments", GetType(List(Of ActiveColorSegment)),
        GetType(SimonGauge), New FrameworkPropertyMetadata(New List(Of ActiveColorSegment)(), FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ActiveColorSegmentsChanged))

    Public Property ActiveColorSegments As List(Of ActiveColorSegment)
        Get
            Return GetValue(ActiveColorSegmentsProperty)
        End Get
        Set(ByVal value As List(Of ActiveColorSegment))
            SetValue(ActiveColorSegmentsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Takes the bounds from the first segment's StartValue and the last segment's EndValue, in
    ''' list order. For example, segments 0..30, 30..70 and 70..100 set MinValue to "0" and MaxValue
    ''' to "100".
    ''' </summary>
    Private Shared Sub ActiveColorSegmentsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Den neuen Wert als List(Of ActiveColorSegment) holen
            Dim newSegments As List(Of ActiveColorSegment) = CType(d.GetValue(ActiveColorSegmentsProperty), List(Of ActiveColorSegment))

            ' Erste und letzte Schwellen extrahieren (sofern mindestens ein Segment existiert)
            Dim firstSegment As ActiveColorSegment = newSegments.FirstOrDefault()
            Dim lastSegment As ActiveColorSegment = newSegments.LastOrDefault()

            ' An empty list returns here and keeps the current bounds; a single segment supplies
            ' both bounds.
            If firstSegment Is Nothing OrElse lastSegment Is Nothing Then
                ' Falls leer oder ungültig, keine Änderung
                Return
            End If

            Dim minThreshold As Double = firstSegment.StartValue
            Dim maxThreshold As Double = lastSegment.EndValue

            ' The numbers are formatted with _ViewerInputCulture and set through SetValue. That
            ' runs MinValuePropertyChanged and MaxValueChanged, which refresh the cached fields
            ' and replace any bounds set elsewhere.
            d.SetValue(MinValueProperty, minThreshold.ToString(_ViewerInputCulture))
            d.SetValue(MaxValueProperty, maxThreshold.ToString(_ViewerInputCulture))

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly ActiveColorSegmentsGridProperty As DependencyProperty = DependencyProperty.Register(
        "ActiveColorSegmentsGrid", GetType(Grid),
        GetType(SimonGauge), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ActiveColorSegmentsGridChanged))

    Public Property ActiveColorSegmentsGrid As Grid
        Get
            Return GetValue(ActiveColorSegmentsGridProperty)
        End Get
        Set(ByVal value As Grid)
            SetValue(ActiveColorSegmentsGridProperty, value)
        End Set
    End Property

    Private Shared Sub ActiveColorSegmentsGridChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Shared ReadOnly UseActiveColorSegmentsProperty As DependencyProperty = DependencyProperty.Register(
        "UseActiveColorSegments", GetType(Boolean),
        GetType(SimonGauge), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf UseActiveColorSegmentsChanged))

    Public Property UseActiveColorSegments As Boolean
        Get
            Return CBool(GetValue(UseActiveColorSegmentsProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(UseActiveColorSegmentsProperty, value)
        End Set
    End Property

    Private Shared Sub UseActiveColorSegmentsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Shared ReadOnly InactiveColorProperty As DependencyProperty = DependencyProperty.Register(
         "InactiveColor", GetType(String),
         GetType(SimonGauge), New FrameworkPropertyMetadata("#FF484D5F", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf InactiveColorChanged))

    Public Property InactiveColor As String
        Get
            Return GetValue(InactiveColorProperty)
        End Get
        Set(ByVal value As String)
            SetValue(InactiveColorProperty, value)
        End Set
    End Property

    Private Shared Sub InactiveColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Shared ReadOnly EinheitValueProperty As DependencyProperty = DependencyProperty.Register(
    "EinheitValue", GetType(String),
    GetType(SimonGauge), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf EinheitValuePropertyChanged))

    Public Property EinheitValue As String
        Get
            Return CStr(GetValue(EinheitValueProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EinheitValueProperty, value)
        End Set
    End Property

    Private Shared Sub EinheitValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Shared ReadOnly EinheitVisProperty As DependencyProperty = DependencyProperty.Register(
        "EinheitVis", GetType(Visibility),
        GetType(SimonGauge), New FrameworkPropertyMetadata(Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf EinheitVisChanged))

    Public Property EinheitVis As Visibility
        Get
            Return CType(GetValue(EinheitVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(EinheitVisProperty, value)
        End Set
    End Property

    Private Shared Sub EinheitVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' While Visible, ValuePropertyChanged also pushes each new position into EditSliderValue.
    ''' </summary>
    Public Shared ReadOnly EditSliderVisProperty As DependencyProperty = DependencyProperty.Register(
        "EditSliderVis", GetType(Visibility),
        GetType(SimonGauge), New FrameworkPropertyMetadata(Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf EditSliderVisPropertyChanged))

    Public Property EditSliderVis As Visibility
        Get
            Return CType(GetValue(EditSliderVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(EditSliderVisProperty, value)
        End Set
    End Property

    Private Shared Sub EditSliderVisPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Slider position in the form GetAngleReverse produces. Value changes write it, and mouse
    ''' release reads it back to compute the value to send.
    ''' </summary>
    Public Shared ReadOnly EditSliderValueProperty As DependencyProperty = DependencyProperty.Register(
    "EditSliderValue", GetType(Double),
    GetType(SimonGauge), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf EditSliderValuePropertyChanged))

    Public Property EditSliderValue As Double
        Get
            Return CDbl(GetValue(EditSliderValueProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(EditSliderValueProperty, value)
            RaisePropertyChanged("EditSliderValue")
        End Set
    End Property

    Private Shared Sub EditSliderValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Value computed on the last mouse release, scaled between MinValue and MaxValue; this is the
    ''' number posted to the websocket.
    ''' </summary>
    Public Shared ReadOnly EditSliderChangingValueProperty As DependencyProperty = DependencyProperty.Register(
        "EditSliderChangingValue", GetType(Double),
        GetType(SimonGauge), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf EditSliderChangingValuePropertyChanged))

    Public Property EditSliderChangingValue As Double
        Get
            Return CDbl(GetValue(EditSliderChangingValueProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(EditSliderChangingValueProperty, value)
            RaisePropertyChanged("EditSliderChangingValue")
        End Set
    End Property

    Private Shared Sub EditSliderChangingValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Visible from a left button press on the pointer grid until its release.
    ''' </summary>
    Public Shared ReadOnly EditSliderChangingValueVisProperty As DependencyProperty = DependencyProperty.Register(
         "EditSliderChangingValueVis", GetType(Visibility),
         GetType(SimonGauge), New FrameworkPropertyMetadata(Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf EditSliderChangingValueVisPropertyChanged))

    Public Property EditSliderChangingValueVis As Visibility
        Get
            Return CType(GetValue(EditSliderChangingValueVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(EditSliderChangingValueVisProperty, value)
            RaisePropertyChanged("EditSliderChangingValueVis")
        End Set
    End Property

    Private Shared Sub EditSliderChangingValueVisPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)


    End Sub

    Public Shared ReadOnly SliderColorProperty As DependencyProperty = DependencyProperty.Register(
         "SliderColor", GetType(String),
         GetType(SimonGauge), New FrameworkPropertyMetadata("Red", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf SliderColorPropertyChanged))

    Public Property SliderColor As String
        Get
            Return GetValue(SliderColorProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SliderColorProperty, value)
        End Set
    End Property

    Private Shared Sub SliderColorPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)


    End Sub

    Public Shared ReadOnly GaugeDebugVisProperty As DependencyProperty = DependencyProperty.Register(
        "DebugVis", GetType(Visibility),
        GetType(SimonGauge), New FrameworkPropertyMetadata(Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf GaugeDebugVisPropertyChanged))

    Public Property GaugeDebugVis As Visibility
        Get
            Return CType(GetValue(GaugeDebugVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(GaugeDebugVisProperty, value)
            RaisePropertyChanged("GaugeDebugVisProperty")
        End Set
    End Property

    Private Shared Sub GaugeDebugVisPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)


    End Sub

#End Region

    ''' <summary>
    ''' Checks the configured target once the control has loaded: the key must be in the cache, and
    ''' its valuetyp must be _Integer or _Numeric. Either failure is only logged, and the gauge
    ''' keeps all its properties.
    ''' </summary>
    Private Sub simonGauge_Loaded(sender As Object, e As RoutedEventArgs)

        Dim targetKonfig As clsDataKonfig = Nothing
        Dim res As Boolean = CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, targetKonfig)
        If Not res Then
            Logging.LogError(New Exception(String.Format(simon_gauge_couldn_t_find_dk, TargetDataKonfig)))
            Return
        End If

        'Test if DK is numeric
        If targetKonfig.valuetyp = clsDataKonfig.DataKonfigTyp._Integer Or targetKonfig.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric Then
            'OK, do nothing
        Else
            Logging.LogError(New Exception(String.Format(simon_gauge_needs_integer_numeric, TargetDataKonfig, targetKonfig.valuetyp)))
            Return
        End If

    End Sub

    ''' <summary>
    ''' True between a left button press and release on the pointer grid.
    ''' </summary>
    Private _isPressed As Boolean
    Private _templateCanvas As Canvas
    Private _radianValue As Double

    ''' <summary>
    ''' Marks the drag as started and shows the changing-value display.
    ''' </summary>
    Private Sub Pointer_Grid_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Try
            ' Start tracking the mouse movement
            Me._isPressed = True
            Me.EditSliderChangingValueVis = Visibility.Visible
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the slider position back into a value in the bounds and sends it.
    ''' </summary>
    Private Sub Pointer_Grid_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Try
            Me._isPressed = False
            'Calculate Value from angle
            Dim angle As Double = Math.Round(ArcSliderHelper.GetAngle(EditSliderValue, 120, -120), MidpointRounding.AwayFromZero)
            ' Linear map from -120..120 back onto MinValue..MaxValue. For example, angle 0 with
            ' bounds "0" and "100" gives (120/240)*100 + 0 = 50, and -120 gives 0. CDbl converts
            ' the raw text with the current culture rather than reading the cached fields; text it
            ' cannot convert throws, and nothing is posted.
            Dim value As Double = (((angle - (-120)) / 240) * (CDbl(Me.MaxValue) - CDbl(Me.MinValue))) + CDbl(Me.MinValue)

            Console.WriteLine(calculate_angle & angle)
            Console.WriteLine(calculate_value & value)

            Me.EditSliderChangingValueVis = Visibility.Collapsed
            Me.EditSliderChangingValue = value
            ' Posts the target key, the computed value and the current local time as text through
            ' the cache's websocket sender. Value and the arc are not changed here.
            CacheInstance.WebsocketSender.PostDKToWebsocket(Me.TargetDataKonfig, Me.EditSliderChangingValue, Date.Now.ToString)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub Pointer_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        Try
            If Me._isPressed Then
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

End Class

''' <summary>
''' Binding converter that passes a Double through ArcSliderHelper.GetAngle with the same 120 and
''' -120 pair used on mouse release.
''' </summary>
Public Class ValueAngleConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type,
        ByVal parameter As Object,
        ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' Only a boxed Double is converted. Any other value, including a boxed Integer or a
        ' numeric string, yields 0.0.
        If TypeOf value Is Double Then
            Dim val As Double = CDbl(value)
            Dim minVal As Double = -120
            Dim maxVal As Double = 120

            Return ArcSliderHelper.GetAngle(val, maxVal, minVal)
        End If
        Return 0.0

    End Function

    ''' <summary>
    ''' Returns Nothing for any input, so only the forward direction produces an angle.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
