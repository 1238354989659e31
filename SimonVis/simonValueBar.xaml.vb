' Shows a numeric data point as a filled bar inside OuterGrid. On load the control finds its data
' configuration in the shared cache by the TargetDataKonfig key, subscribes to its PropertyChanged
' and redraws on each change. A redraw reads the latest integer or numeric value and turns it into
' a 0 to 1 fraction of the MinValue to MaxValue range. It then splits OuterGrid into two
' star-sized columns or rows and puts InnerGrid in the active part according to Orientation. The
' active brush comes from the first ColorRegion containing the value, else ActiveBackground, and
' the subscription is dropped on unload and restored on the next load.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports SiMon_Classes

''' <summary>
''' Interaction logic for simonValueBar.xaml
''' </summary>
Partial Public Class simonValueBar
    Inherits SimonControlBase


    ''' <summary>
    ''' The Set flags record whether the matching bound text parsed; when false,
    ''' GetRelativeActiveBarValue uses 0 or 100 instead of the stored value, which is then 0.
    ''' </summary>
    Private _MinValueIsSet As Boolean
    Private _ParsedMinValue As Double
    Private _MaxValueIsSet As Boolean
    Private _ParsedMaxValue As Double
    ''' <summary>
    ''' Bound on the first successful load and kept across unload/load cycles; its PropertyChanged
    ''' drives every redraw.
    ''' </summary>
    Private _DataKonfig As clsDataKonfig
    Private _WebsocketSender As IViewerWebsocketSender
    ''' <summary>
    ''' Brushes exposed for binding; the inactive one is copied from InactiveBackground once at
    ''' first load, the active one is replaced on every redraw.
    ''' </summary>
    Private _ActiveBackgroundBrush As Brush
    Private _InactiveBackgroundBrush As Brush
    Private _ColorRegions As ObservableCollection(Of ColorRegion) = New ObservableCollection(Of ColorRegion)


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        AddHandler Loaded, AddressOf Control_Loaded
        AddHandler Unloaded, AddressOf Control_Unloaded

    End Sub


    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        ' On a reload the configuration is already known, so only refresh and re-subscribe, since
        ' Control_Unloaded removed the handler.
        If _DataKonfig IsNot Nothing Then
            UpdateControl()
            AddHandler _DataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
            Return
        End If

        Dim cache = CacheInstance
        If cache Is Nothing Then Return

        _WebsocketSender = cache.WebsocketSender

        ' The key is read only here, on the first load that finds the configuration; later
        ' TargetDataKonfig changes do not rebind because the branch above returns first.
        Dim targetKey As String = TargetDataKonfig
        Dim datakonfig As clsDataKonfig = Nothing

        If Not cache.NewDKCacheDictionary.TryGetValue(targetKey, datakonfig) Then
            LogControl($"Did not find datakonfig {targetKey} for {NameOf(simonValueBar)} control")
            Exit Sub
        End If

        ' Copied before subscribing so the first UpdateControl already has the configured brushes.
        ActiveBackgroundBrush = ActiveBackground
        InactiveBackgroundBrush = InactiveBackground

        _DataKonfig = datakonfig
        AddHandler _DataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler

        UpdateControl()

    End Sub


    ''' <summary>
    ''' Dropping the handler stops an unloaded control from redrawing; the configuration reference
    ''' is kept so a later load can subscribe again.
    ''' </summary>
    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)
        If _DataKonfig IsNot Nothing Then
            RemoveHandler _DataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
        End If
    End Sub


    ''' <summary>
    ''' Any property change on the configuration triggers a full redraw, whichever property it was.
    ''' </summary>
    Private Sub DataKonfigPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        UpdateControl()
    End Sub

    Private Sub UpdateControl()

        Dim currentValue As Double = Nothing
        If _DataKonfig IsNot Nothing Then
            currentValue = 0
            ' Only integer and numeric configurations produce a bar; any other value type leaves
            ' the grid untouched.
            Select Case _DataKonfig.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Integer
                    currentValue = _DataKonfig.lastvalueint(True, 1)
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    currentValue = _DataKonfig.lastvaluenumeric(True, 1)
                Case Else
                    Exit Sub
            End Select

            ' Grid definitions are UI objects, so the layout work is sent to the application
            ' dispatcher whichever thread raised the change; Invoke blocks the caller until it
            ' finishes.
            Application.Current.Dispatcher.Invoke(Sub() UpdateRowsOrColumnsForOrientation(currentValue))
        End If

    End Sub

    Private Sub UpdateRowsOrColumnsForOrientation(currentValue As Double)

        Dim currentOrientation As SiMon_Classes.Orientation = Orientation
        ' Both collections are cleared so a switch between horizontal and vertical orientation
        ' leaves no stale definitions; an Orientation outside the four cases leaves OuterGrid with
        ' none.
        OuterGrid.ColumnDefinitions.Clear()
        OuterGrid.RowDefinitions.Clear()

        Dim relativeActiveBarValue As Double = GetRelativeActiveBarValue(currentValue)
        ' The two star weights always sum to 1, e.g. 0.3 active and 0.7 inactive give the active
        ' column 30% of the width.
        Dim relativeInactiveBarValue = 1 - relativeActiveBarValue

        Select Case currentOrientation
            Case SiMon_Classes.Orientation.LeftToRight
                OuterGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(relativeActiveBarValue, GridUnitType.Star)})
                OuterGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(relativeInactiveBarValue, GridUnitType.Star)})
                ' InnerGrid sits in whichever column holds the active weight, so it is the visible
                ' filled part.
                Grid.SetColumn(InnerGrid, 0)

            Case SiMon_Classes.Orientation.RightToLeft
                OuterGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(relativeInactiveBarValue, GridUnitType.Star)})
                OuterGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(relativeActiveBarValue, GridUnitType.Star)})
                Grid.SetColumn(InnerGrid, 1)

            Case SiMon_Classes.Orientation.BottomToTop
                ' Rows: inactive above, active below, so the bar fills from the bottom.
                OuterGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(relativeInactiveBarValue, GridUnitType.Star)})
                OuterGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(relativeActiveBarValue, GridUnitType.Star)})
                Grid.SetRow(InnerGrid, 1)

            ' Active row first, so the bar fills downwards from the top.
            Case SiMon_Classes.Orientation.TopToBottom
                OuterGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(relativeActiveBarValue, GridUnitType.Star)})
                OuterGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(relativeInactiveBarValue, GridUnitType.Star)})
                Grid.SetRow(InnerGrid, 0)

        End Select

        ' The brush is chosen after layout, from the same value.
        SetActiveBackgroundBrush(currentValue)


    End Sub

    Private Sub SetActiveBackgroundBrush(currentValue As Double)

        Dim regions = ColorRegions
        If regions Is Nothing OrElse regions.Count = 0 Then
            ActiveBackgroundBrush = ActiveBackground
            Exit Sub
        End If

        ' Regions are tested in collection order and the first match wins, so overlapping regions
        ' are resolved by their position.
        Dim matchedRegion = regions.FirstOrDefault(Function(x) ColorRegionIsMatch(x, currentValue))
        Dim matchedBrush = matchedRegion?.Background
        ' A matching region without a brush counts as no match.
        If matchedRegion Is Nothing OrElse matchedBrush Is Nothing Then
            ActiveBackgroundBrush = ActiveBackground
            Exit Sub
        End If

        ActiveBackgroundBrush = matchedBrush

    End Sub

    Private Shared Function ColorRegionIsMatch(region As ColorRegion, value As Double) As Boolean

        Dim leftBoundary As Double = region.ParsedMinValue
        Dim rightBoundary As Double = region.ParsedMaxValue

        ' Example: min 10 inclusive and max 20 exclusive match 10 and 19.9 but not 20; if min is
        ' above max no value can match.
        Dim valueHasPassedLeftBoundary As Boolean = If(region.MinValueIsInclusive, leftBoundary <= value, leftBoundary < value)
        Dim valueHasNotPassedRightBoundary As Boolean = If(region.MaxValueIsInclusive, value <= rightBoundary, value < rightBoundary)

        Return valueHasPassedLeftBoundary AndAlso valueHasNotPassedRightBoundary

    End Function

    Private Function GetRelativeActiveBarValue(currentValue As Double) As Double

        ' Unparsed bounds fall back one by one, e.g. only MaxValue "50" set gives a range of 0 to
        ' 50.
        Dim minValue As Double = If(_MinValueIsSet, _ParsedMinValue, 0)
        Dim maxValue As Double = If(_MaxValueIsSet, _ParsedMaxValue, 100)

        'Default to minimum of 0 and maximum of 100 if both of min and max values are the same
        If minValue = maxValue Then
            minValue = 0
            maxValue = 100
        End If

        Dim relativeActiveBarValue As Double = 0

        ' Out-of-range values clamp to an empty or full bar. Example: range 20 to 70 and value 45
        ' give 25 / 50 = 0.5. If min exceeds max, every value is either below min or above max, so
        ' only 0 or 1 results.
        If currentValue < minValue Then
            relativeActiveBarValue = 0
        ElseIf currentValue > maxValue Then
            relativeActiveBarValue = 1
        Else
            Dim relationSize = Math.Abs(maxValue - minValue)
            relativeActiveBarValue = Math.Abs(currentValue - minValue) / relationSize
        End If

        Return relativeActiveBarValue
    End Function

    Private Shared Sub ParseValue(newValue As Object, ByRef valueToChange As Double, ByRef IsSetProperty As Boolean)
        Try
            ' A non-string value makes DirectCast throw; the error is logged and the target fields
            ' keep their previous values.
            Dim stringValue = DirectCast(newValue, String)
            Dim parsedValue As Double = 0
            ' A failed parse clears the value and marks the bound as unset, so the default end of
            ' the range applies.
            If Not TryParseDoubleForViewerCulture(stringValue, parsedValue) Then
                valueToChange = 0
                IsSetProperty = False
            Else
                valueToChange = parsedValue
                IsSetProperty = True
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' SetActiveBackgroundBrush replaces this on each redraw, with change notification through
    ''' SetProperty.
    ''' </summary>
    Public Property ActiveBackgroundBrush() As Brush
        Get
            Return _ActiveBackgroundBrush
        End Get
        Set(ByVal value As Brush)
            SetProperty(_ActiveBackgroundBrush, value)
        End Set
    End Property

    Public Property InactiveBackgroundBrush() As Brush
        Get
            Return _InactiveBackgroundBrush
        End Get
        Set(ByVal value As Brush)
            SetProperty(_InactiveBackgroundBrush, value)
        End Set
    End Property

    ''' <summary>
    ''' The collection is read on each redraw, so added regions or a replaced collection take effect
    ''' at the next data change.
    ''' </summary>
    Public Property ColorRegions() As ObservableCollection(Of ColorRegion)
        Get
            Return _ColorRegions
        End Get
        Set(ByVal value As ObservableCollection(Of ColorRegion))
            SetProperty(_ColorRegions, value)
        End Set
    End Property


    Public Property MinValue() As String
        Get
            Return DirectCast(GetValue(MinValueProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Kept as text and parsed in MinValueChanged; the bar is not recomputed here, only at the next
    ''' UpdateControl.
    ''' </summary>
    Public Shared ReadOnly MinValueProperty As DependencyProperty = DependencyProperty.Register("MinValue",
        GetType(String), GetType(simonValueBar), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MinValueChanged))

    ''' <summary>
    ''' The parsed value and its Set flag are written straight into the instance fields by
    ''' reference.
    ''' </summary>
    Private Shared Sub MinValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse Not (TypeOf d Is simonValueBar) Then Exit Sub
        Dim valueBar = DirectCast(d, simonValueBar)
        ParseValue(e.NewValue, valueBar._ParsedMinValue, valueBar._MinValueIsSet)
    End Sub

    Public Property MaxValue() As String
        Get
            Return DirectCast(GetValue(MaxValueProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same parsing as MinValue, into the max fields.
    ''' </summary>
    Public Shared ReadOnly MaxValueProperty As DependencyProperty = DependencyProperty.Register("MaxValue",
        GetType(String), GetType(simonValueBar), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MaxValueChanged))

    Private Shared Sub MaxValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse Not (TypeOf d Is simonValueBar) Then Exit Sub
        Dim valueBar = DirectCast(d, simonValueBar)
        ParseValue(e.NewValue, valueBar._ParsedMaxValue, valueBar._MaxValueIsSet)
    End Sub

    Public Property TargetDataKonfig() As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Key into the cache dictionary used by Control_Loaded.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfig",
        GetType(String), GetType(simonValueBar), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDataKonfigChanged))

    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse Not (TypeOf d Is simonValueBar) Then Exit Sub
        Dim valueBar = DirectCast(d, simonValueBar)

    End Sub

    Public Property InactiveBackground() As Brush
        Get
            Return DirectCast(GetValue(InactiveBackgroundProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(InactiveBackgroundProperty, value)
        End Set

    End Property

    ''' <summary>
    ''' Defaults to transparent; copied to InactiveBackgroundBrush at first load.
    ''' </summary>
    Public Shared ReadOnly InactiveBackgroundProperty As DependencyProperty = DependencyProperty.Register(NameOf(InactiveBackground), GetType(Brush), GetType(simonValueBar),
                                                                           New FrameworkPropertyMetadata(Brushes.Transparent, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf InactiveBackgroundChanged))

    Private Shared Sub InactiveBackgroundChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse Not (TypeOf d Is simonValueBar) Then Exit Sub
        Dim valueBar = DirectCast(d, simonValueBar)
    End Sub

    Public Property ActiveBackground() As Brush
        Get
            Return DirectCast(GetValue(ActiveBackgroundProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(ActiveBackgroundProperty, value)
        End Set

    End Property

    ''' <summary>
    ''' Defaults to black; this is the fallback brush whenever no ColorRegion matches or none are
    ''' defined.
    ''' </summary>
    Public Shared ReadOnly ActiveBackgroundProperty As DependencyProperty = DependencyProperty.Register(NameOf(ActiveBackground), GetType(Brush), GetType(simonValueBar),
                                                                           New FrameworkPropertyMetadata(Brushes.Black, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ActiveBackgroundChanged))

    Private Shared Sub ActiveBackgroundChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse Not (TypeOf d Is simonValueBar) Then Exit Sub
        Dim valueBar = DirectCast(d, simonValueBar)
    End Sub

    Public Property Orientation() As SiMon_Classes.Orientation
        Get
            Return DirectCast(GetValue(OrientationProperty), SiMon_Classes.Orientation)
        End Get
        Set(value As SiMon_Classes.Orientation)
            SetValue(OrientationProperty, value)
        End Set

    End Property


    ''' <summary>
    ''' Read on each redraw to choose columns or rows; defaults to LeftToRight.
    ''' </summary>
    Public Shared ReadOnly OrientationProperty As DependencyProperty = DependencyProperty.Register(NameOf(Orientation), GetType(SiMon_Classes.Orientation), GetType(simonValueBar),
                                                                           New FrameworkPropertyMetadata(SiMon_Classes.Orientation.LeftToRight, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf OrientationChanged))

    Private Shared Sub OrientationChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse Not (TypeOf d Is simonValueBar) Then Exit Sub
        Dim valueBar = DirectCast(d, simonValueBar)
    End Sub

End Class
