' Plots one OxyPlot series per configured data key, as a line chart or a column chart. Each key's
' history is loaded by a websocket request and kept current by a refresh timer and by live value
' events. Loaded reads the dependency properties once, builds the axes and series, and sends one
' request per series. Each answer comes back through CallBackReturn into UpdateDiagramValues,
' which finds the series by its Tag (the key name), prepares the points and redraws. A transparent
' mouse layer drives selection zoom, right-button panning, wheel zoom, a scrollbar that mirrors
' the visible time window, and hover highlights that fill the custom legend. Series, highlight
' shapes and column wrappers are created in the same order, and several lookups rely on that order
' or on the Tag matching the key name.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Text
Imports System.IO
Imports System.Timers
Imports MahApps.Metro.Controls
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Wpf
Imports OxyPlot.Annotations
Imports OxyPlot.Series
Imports SiMon_Classes
Imports SiMon_Classes.clsCacheBase
Imports System.Windows.Markup
Imports System.Windows.Controls.Primitives
Imports SiMon_Classes.CacheInstance
Imports System.Collections.Generic
Imports PelroVan.WPF.Common.CommonControlBase
Imports SiMon_Classes.CacheBase
Imports SiMon_Languages


Partial Public Class simonDiagramm
    Inherits SimonControlBase

#Region "Class members"
    ''' <summary>
    ''' Captured when the control is constructed, so it is the dispatcher of the creating thread.
    ''' BeginInvoke on it posts axis and margin changes back to that thread.
    ''' </summary>
    Private ReadOnly MyDispatcher As Dispatcher = Dispatcher.CurrentDispatcher

    Private CollsName As ObservableCollection(Of String) = New ObservableCollection(Of String)
    Private CollFarben As ObservableCollection(Of String) = New ObservableCollection(Of String)

    ''' <summary>
    ''' A DispatcherTimer, so each Tick runs on the UI dispatcher and re-requests all series there.
    ''' Its interval comes from RefreshTimer, read as seconds.
    ''' </summary>
    Public RefreshDTimer As DispatcherTimer = New DispatcherTimer
    ''' <summary>
    ''' Gate checked on every tick. The timer keeps running, but its ticks do nothing while this is
    ''' False; reloading with picked dates sets it to False.
    ''' </summary>
    Private IsTimerActive As Boolean
    ''' <summary>
    ''' True only when the parsed interval is positive. The reset and reload buttons change
    ''' IsTimerActive and the refresh indicators only when this is set.
    ''' </summary>
    Private IsTimerSet As Boolean
    ''' <summary>
    ''' Gate for DKPropertyChangedHandler. Live values are ignored while it is False, even though
    ''' the handlers stay attached.
    ''' </summary>
    Private AreLiveChangesActive As Boolean
    ''' <summary>
    ''' One ellipse per line series, added in the same order as the series. SetHighlights takes the
    ''' shape at the series' index in MyModel.Series, so both lists must stay aligned.
    ''' </summary>
    Private EllipsesList As List(Of Ellipse) = New List(Of Ellipse)
    ''' <summary>
    ''' One rectangle per column series, aligned with the model's series order in the same way as
    ''' EllipsesList.
    ''' </summary>
    Private RectangleList As List(Of Rectangle) = New List(Of Rectangle)

    ''' <summary>
    ''' Target number of category labels on the bar chart's X axis. It is recomputed as one label
    ''' per 120 px of model width, and CalculateMajorStep divides the visible categories by it.
    ''' </summary>
    Private barChartLabelAmount As Integer = 5

    ''' <summary>
    ''' Format of the bar chart's category labels. GetCategoryAxisDateTime parses these labels back
    ''' into times, so the format must still parse once its dash is removed.
    ''' </summary>
    Private dateTimeFormat As String = "dd.MM.yy - HH:mm:ss"

    ''' <summary>
    ''' Set once in Loaded when FillDataOnlyOnChange is "1". The column path reads this flag, while
    ''' the line path uses the text carried back with each answer.
    ''' </summary>
    Private fillDataOnlyOnChangeBool As Boolean = False
#End Region

#Region "Binding properties"
    ''' <summary>
    ''' Created on first read with the built-in legend off, because the control draws its own legend
    ''' from LegendItems. The text colour is taken from FontColor at that moment, so a later
    ''' FontColor change does not reach the model.
    ''' </summary>
    Public Property MyModel As PlotModel
        Get
            If _MyModel Is Nothing Then
                _MyModel = New PlotModel() With {.IsLegendVisible = False,
                                                                 .Background = ParseToOxyColor("Transparent"),
                                                                 .TextColor = ParseToOxyColor(FontColor)}
            End If
            Return _MyModel
        End Get
        Set(value As PlotModel)
            _MyModel = value
        End Set
    End Property
    Private _MyModel As PlotModel

    ''' <summary>
    ''' Start of the range used for requests and for the time axis. Loaded and ResetAll set it from
    ''' Von, and the start date picker sets it too. Bindings are notified on every set.
    ''' </summary>
    Public Property VonDate As DateTime
        Get
            Return _VonDate
        End Get
        Set(value As DateTime)
            _VonDate = value
            RaisePropertyChanged("VonDate")
        End Set
    End Property
    Private _VonDate As DateTime

    ''' <summary>
    ''' End of the range. DKPropertyChangedHandler also moves it forward when a live value lies past
    ''' the axis' absolute maximum.
    ''' </summary>
    Public Property BisDate As DateTime
        Get
            Return _BisDate
        End Get
        Set(value As DateTime)
            _BisDate = value
            RaisePropertyChanged("BisDate")
        End Set
    End Property
    Private _BisDate As DateTime

    ''' <summary>
    ''' One wrapper per column series, linking the data key, the series, its legend entry, its raw
    ''' points and its current column items. Bar code finds a wrapper by matching the key name to
    ''' the series Tag.
    ''' </summary>
    Public Property ColumnSeriesList As List(Of ColumnSeriesWrapper)
        Get
            If _ColumnSeriesList Is Nothing Then _ColumnSeriesList = New List(Of ColumnSeriesWrapper)
            Return _ColumnSeriesList
        End Get
        Set(value As List(Of ColumnSeriesWrapper))
            _ColumnSeriesList = value
        End Set
    End Property
    Private _ColumnSeriesList As List(Of ColumnSeriesWrapper)

    ''' <summary>
    ''' Entries bound to the legend grid. UpdateLegend finds an entry by comparing its Series
    ''' reference with the hovered series.
    ''' </summary>
    Public Property LegendItems As ObservableCollection(Of CustomLegendEntry)
        Get
            If _LegendItems Is Nothing Then _LegendItems = New ObservableCollection(Of CustomLegendEntry)
            Return _LegendItems
        End Get
        Set(value As ObservableCollection(Of CustomLegendEntry))
            _LegendItems = value
        End Set
    End Property
    Private _LegendItems As ObservableCollection(Of CustomLegendEntry)
#End Region

#Region "Mouse handling members"
    ''' <summary>
    ''' Panning and selecting are tracked separately. If both were set, HandleMouseMove would act on
    ''' the selection only, because it checks selecting first.
    ''' </summary>
    Private currentlyPanning As Boolean
    Private panningStartPoint As Point
    Private currentlySelecting As Boolean
    Private selectionStartPoint As Point
    Private selectionEndPoint As Point
    ''' <summary>
    ''' Shared lock object for the queue helpers, so Enqueue calls made through them are serialised
    ''' with each other.
    ''' </summary>
    Private SyncHandle As Object = New Object
#End Region

#Region "class functions"

    ''' <summary>
    ''' Builds the whole chart once the control is loaded: properties, axes, timer, series, legend
    ''' entries, highlight shapes, and the first data request for each series. Preview views stop at
    ''' the first check, so no requests or handlers are created for them.
    ''' </summary>
    Private Sub UserControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If MyBase.IsPreviewView Then Exit Sub

            ' Removes OxyPlot's own left single-click action from the plot view, because a left
            ' drag is used for the selection zoom handled by the mouse layer.
            MainModel_PlotView.ActualController.UnbindMouseDown(OxyPlot.OxyMouseButton.Left, clickCount:=1)

            ' Defaults for empty properties. Init_Axes and the series setup below read both
            ' values, so they must be set first.
            If String.IsNullOrEmpty(ChartType) Then ChartType = "Line"
            If String.IsNullOrEmpty(FontColor) Then FontColor = "Black"

            ' Axes must exist before series are added, because the series, highlight and scrollbar
            ' code all look up the bottom and left axes.
            Init_Axes()

            ' An empty RefreshTimer or "0" means no auto refresh, and the refresh indicator grids
            ' keep their XAML state.
            If RefreshTimer <> "0" And RefreshTimer <> "" Then
                Init_DTimer()
                ' A refresh value that does not give a positive interval sets no timer, which would
                ' otherwise tick without pause.
                IsTimerSet = RefreshDTimer.Interval > TimeSpan.Zero
                IsTimerActive = True
                RefreshActive_Grid.Visibility = Visibility.Visible
                RefreshInactive_Grid.Visibility = Visibility.Collapsed
            End If

            ' Von and Bis are texts parsed against the current time. The range is fixed here, and
            ' each tick parses it again.
            VonDate = ConvStringToDate(Von, DiagramFromTo.von)
            BisDate = ConvStringToDate(Bis, DiagramFromTo.bis)

            ' Aligns the zoom bar with the plot margins. Before the first render these margins can
            ' still be zero, so SetZoombarLeftMargin realigns the bar after each data update.
            If ZoomBarVis = Visibility.Visible Then
                Dim margLeft = MyModel.ActualPlotMargins.Left
                Dim margRight = MyModel.ActualPlotMargins.Right
                ZoomBar_Grid.Margin = New Thickness(margLeft, 0, margRight, 0)
            Else
                ZoomBar_Grid.Visibility = ZoomBarVis
            End If

            MyModel.PlotAreaBorderColor = ParseToOxyColor(AxisBorderColor)
            ' Schemas and colours are paired by position. Example: "A|B|C" with "Red|Blue" gets
            ' "Black" appended, so C is drawn black. Extra colours are ignored.
            Dim SchemasArr As List(Of String) = TargetSchemas.Split("|").ToList
            Dim ColorsArr As List(Of String) = TargetColors.Split("|").ToList
            If ColorsArr.Count < SchemasArr.Count Then FillMissingSeriesColors(SchemasArr.Count - ColorsArr.Count, ColorsArr)
            ' Only the exact text "1" turns on the fill mode for the column path.
            If Not String.IsNullOrWhiteSpace(FillDataOnlyOnChange) AndAlso FillDataOnlyOnChange.Equals("1") Then fillDataOnlyOnChangeBool = True
            ' Clearing these two lets a repeated Loaded, after Unloaded, rebuild the series and
            ' legend from scratch.
            MyModel.Series.Clear()
            LegendItems.Clear()
            For i As Integer = 0 To SchemasArr.Count - 1
                Dim sName As String = SchemasArr.ElementAt(i)
                Dim seriesColorString As String = ColorsArr.ElementAt(i)
                Dim myDk As clsDataKonfig = Nothing
                ' Names not found in the cache get no series. The colour index still follows the
                ' schema position, so later names keep their own colours.
                If CacheInstance.NewDKCacheDictionary.TryGetValue(sName, myDk) Then
                    ' The handler is attached once per key. Unloaded detaches it again by looking
                    ' up each series Tag.
                    If ShowLiveChanges Then
                        AddHandler myDk.ValueChanged, AddressOf DKPropertyChangedHandler
                        AreLiveChangesActive = True
                        ResetZoom_Button.Visibility = Visibility.Visible
                    End If
                    ' A ChartType other than "Line" or "Bar" (exact case) creates no series, and
                    ' Init_Axes then creates no X axis either.
                    Select Case ChartType
                        Case "Line"
                            Init_LineSeries(myDk, seriesColorString)
                        Case "Bar"
                            Init_BarSeries(myDk, seriesColorString)
                    End Select
                End If
            Next
            If ShowLegVis = Visibility.Visible Then Legend_Grid.Width = LegendWidth

            ' One label per 120 px. Example: a model width of 600 gives 5 labels.
            If ChartType = "Bar" Then
                barChartLabelAmount = Math.Floor(MyModel.Width / 120)
                CalculateMajorStep()
            End If

            ' updateData True makes OxyPlot read the ItemsSource of every series again.
            MyModel.InvalidatePlot(updateData:=True)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        ' Started outside the Try, so the timer still runs when part of the setup failed.
        If IsTimerSet Then RefreshDTimer.Start()
    End Sub

    ''' <summary>
    ''' Releases the live value and refresh handlers, so an unloaded control is not kept alive or
    ''' fed; Loaded adds them again and restarts the timer.
    ''' </summary>
    Private Sub UserControl_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If MyBase.IsPreviewView Then Exit Sub
            RefreshDTimer.Stop()
            RemoveHandler Me.RefreshDTimer.Tick, AddressOf RefreshDTimer_Tick
            For Each series As OxyPlot.Series.Series In MyModel.Series
                Dim myDk As clsDataKonfig = Nothing
                If CacheInstance.NewDKCacheDictionary.TryGetValue(series.Tag.ToString, myDk) Then RemoveHandler myDk.ValueChanged, AddressOf DKPropertyChangedHandler
            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the zoom bar's left and right margins equal to the plot area's distance from the model
    ''' edges. The change is queued at Background priority, so PlotArea is read after pending
    ''' higher-priority dispatcher work such as layout and rendering. Errors are ignored.
    ''' </summary>
    Private Sub SetZoombarLeftMargin()
        Try
            If MyModel IsNot Nothing Then
                MyDispatcher.BeginInvoke(New Action(Sub()
                                                        ZoomBar_Grid.Margin = New Thickness(MyModel.PlotArea.Left, 0, MyModel.Width - MyModel.PlotArea.Right, 0)
                                                    End Sub), DispatcherPriority.Background)
            End If
        Catch ex As Exception
        End Try
    End Sub
#Region "init functions"
    ''' <summary>
    ''' Rebuilds the axes: a DateTimeAxis for line charts or a CategoryAxis for bar charts at the
    ''' bottom, and a LinearAxis on the left that can neither zoom nor pan, so wheel and drag move
    ''' only the time axis. It works on the backing field, so the model must already exist. Errors
    ''' are swallowed and leave whatever axes were already added.
    ''' </summary>
    Private Sub Init_Axes()
        Try
            _MyModel.Axes.Clear()
            Dim timeAxis As DateTimeAxis
            If ChartType = "Line" Then
                timeAxis = New DateTimeAxis With {.Position = AxisPosition.Bottom,
                                                                .IsAxisVisible = ShowXAxisBool,
                                                                .TextColor = ParseToOxyColor(FontColor)}
                _MyModel.Axes.Add(timeAxis)
            ElseIf ChartType = "Bar" Then
                ' Starts with a single label for the current time until data arrive.
                ' AbsoluteMinimum 0 stops panning left of the first category.
                ' UpdateColumnChartValues later replaces ItemsSource and sets AbsoluteMaximum.
                Dim timeAxis2 = New CategoryAxis With {.Position = AxisPosition.Bottom,
                                                      .IsAxisVisible = ShowXAxisBool,
                                                      .IsTickCentered = True,
                                                      .ItemsSource = {DateTime.Now.ToString(dateTimeFormat)}.ToList(),
                                                      .TextColor = ParseToOxyColor(FontColor),
                                                      .AbsoluteMinimum = 0
                                                      }

                _MyModel.Axes.Add(timeAxis2)
            End If
            Dim valueAxis As New LinearAxis With {.Position = AxisPosition.Left,
                                                                .IsZoomEnabled = False,
                                                                .IsPanEnabled = False,
                                                                .TextColor = ParseToOxyColor(FontColor),
                                                                .IsAxisVisible = ShowYAxisBool}
            ' The fixed range of 0 to 100 is used when StaticYAxis is on but Min is not below Max.
            ' Example: Min 50 and Max 20 give 0..100.
            Dim lowerAbsMinimum As Double = 0
            Dim upperAbsMaximum As Double = 100
            ' StaticYAxis fixes both the view and the absolute limits at both ends, and it takes
            ' priority over the min-only and max-only options.
            If StaticYAxis Then
                If StaticYAxis_Min < StaticYAxis_Max Then
                    lowerAbsMinimum = StaticYAxis_Min
                    upperAbsMaximum = StaticYAxis_Max
                End If
                valueAxis.AbsoluteMinimum = lowerAbsMinimum
                valueAxis.AbsoluteMaximum = upperAbsMaximum
                valueAxis.Minimum = lowerAbsMinimum
                valueAxis.Maximum = upperAbsMaximum
            ElseIf StaticYAxis_MaxOnly OrElse StaticYAxis_MinOnly Then
                If StaticYAxis_MinOnly Then
                    valueAxis.AbsoluteMinimum = StaticYAxis_Min
                    valueAxis.Minimum = StaticYAxis_Min
                End If

                If StaticYAxis_MaxOnly Then
                    valueAxis.AbsoluteMaximum = StaticYAxis_Max
                    valueAxis.Maximum = StaticYAxis_Max
                End If
            End If
            _MyModel.Axes.Add(valueAxis)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds one line series for a data key, with its legend entry and hover ellipse, then requests
    ''' its data. Tag holds the key name, which every later lookup (answers, live values, refresh,
    ''' export) uses to find the series. The request comes last because UpdateDiagramValues drops
    ''' any answer whose series is not yet in the model.
    ''' </summary>
    Private Sub Init_LineSeries(myDk As clsDataKonfig, seriesColorString As String)
        Try
            Dim lineSeries As New OxyPlot.Series.LineSeries With {.Title = myDk.bez,
                                                                  .CanTrackerInterpolatePoints = False,
                                                                  .Color = ParseToOxyColor(seriesColorString),
                                                                  .StrokeThickness = LineThickness,
                                                                  .Tag = myDk.sName
                                                                  }
            MyModel.Series.Add(lineSeries)

            ' Legend values start as the placeholders "-" and 0 until the pointer first hovers
            ' over a point.
            If ShowLegVis = Visibility.Visible Then
                'Add legend entry
                Dim legendEntry As New CustomLegendEntry With {.Series = lineSeries,
                                                               .SeriesType = CustomLegendEntry.ChartType.Line,
                                                               .CurrDate = Date.MinValue,
                                                               .CurrDateDateString = "-",
                                                               .CurrDateTimeString = "-",
                                                               .CurrValue = 0,
                                                               .CurrValueUnit = myDk.Einheit,
                                                               .TextColorString = FontColor
                                                              }

                LegendItems.Add(legendEntry)
                RaisePropertyChanged("LegendItems")
            End If

            'Add highlight
            Dim dpe As Ellipse = New Ellipse With {.HorizontalAlignment = System.Windows.HorizontalAlignment.Left,
                                                   .VerticalAlignment = System.Windows.VerticalAlignment.Top,
                                                   .Height = 14,
                                                   .Width = 14,
                                                   .Stroke = Brushes.Black,
                                                   .Fill = ParseToBrush(seriesColorString, 128),
                                                   .StrokeThickness = 1,
                                                   .Visibility = Visibility.Collapsed,
                                                   .Tag = myDk}
            ' The ellipse is half transparent in the series colour and starts collapsed. It is
            ' added at the same position as its series, so SetHighlights reaches it through the
            ' series index. Its Tag keeps the data key.
            EllipsesList.Add(dpe)
            HighlightEllipses_Grid.Children.Add(dpe)

            'Request Data
            RequestDiagramData(myDk.sName, VonDate, BisDate)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a column series for a data key, its wrapper in ColumnSeriesList, an optional legend
    ''' entry and a highlight rectangle, then requests the data. The wrapper keeps the legend entry,
    ''' so bar code can reach it without searching LegendItems.
    ''' </summary>
    Private Sub Init_BarSeries(myDK As clsDataKonfig, seriesColorString As String)
        Try
            Dim barSeries As New OxyPlot.Series.ColumnSeries With {.Title = myDK.bez,
                                                                    .FillColor = ParseToOxyColor(seriesColorString),
                                                                    .Tag = myDK.sName
                                                                    }

            MyModel.Series.Add(barSeries)
            Dim NewWrapper As New ColumnSeriesWrapper With {.MyDK = myDK, .Series = barSeries}
            ColumnSeriesList.Add(NewWrapper)
            If ShowLegVis = Visibility.Visible Then
                'Add legend entry
                Dim legendEntry As New CustomLegendEntry With {.Series = barSeries,
                                                              .SeriesType = CustomLegendEntry.ChartType.Bar,
                                                              .CurrDate = Date.MinValue,
                                                              .CurrDateDateString = "-",
                                                              .CurrDateTimeString = "-",
                                                              .CurrValue = 0,
                                                              .CurrValueUnit = myDK.Einheit,
                                                              .TextColorString = FontColor
                                                              }

                LegendItems.Add(legendEntry)
                NewWrapper.LegendItem = legendEntry
                RaisePropertyChanged("LegendItems")
            End If

            'Add highlight
            Dim dpe = New Rectangle With {.Fill = ParseToBrush(seriesColorString, 128),
                                          .Tag = myDK,
                                          .HorizontalAlignment = System.Windows.HorizontalAlignment.Left,
                                          .VerticalAlignment = System.Windows.VerticalAlignment.Top,
                                          .Margin = New Thickness(0, MyModel.PlotArea.Top, 0, 0),
                                                              .Height = MyModel.PlotArea.Height,
                                                              .Visibility = Visibility.Collapsed}
            ' Rectangles are aligned with the model's series; DrawHighlightRectangle picks one by
            ' the series' position in MyModel.Series. Top and height come from PlotArea as it is
            ' now, possibly before the first render.
            RectangleList.Add(dpe)
            HighlightRectangle_Grid.Children.Add(dpe)

            'Request Data
            RequestDiagramData(myDK.sName, VonDate, BisDate)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Parses RefreshTimer as seconds and attaches the tick handler. Example: "30" gives 30 s. Text
    ''' that Double.Parse rejects gives a zero interval, which Loaded treats as no timer. Each call
    ''' attaches the handler once more, and Unloaded removes one attachment.
    ''' </summary>
    Private Sub Init_DTimer()
        If (RefreshTimer <> "0" And RefreshTimer <> "") Then
            Try
                Dim ts As TimeSpan = GetTimeSpanFromString(RefreshTimer)
                AddHandler Me.RefreshDTimer.Tick, AddressOf RefreshDTimer_Tick
                RefreshDTimer.Interval = ts
            Catch ex As Exception
                Logging.LogError(ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Re-requests every line and column series for the range computed from Von and Bis at this
    ''' moment, so a range set against the current time moves forward. VonDate and BisDate stay
    ''' unchanged, and the answers replace each series' data through CallBackReturn. Ticks are
    ''' ignored while IsTimerActive is False.
    ''' </summary>
    Private Sub RefreshDTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Not IsTimerActive Then Exit Sub
            Dim usedVonDate As DateTime = ConvStringToDate(Von, DiagramFromTo.von)
            Dim usedBisDate As DateTime = ConvStringToDate(Bis, DiagramFromTo.bis)
            For Each Item As OxyPlot.Series.Series In MyModel.Series
                If Item.GetType Is GetType(OxyPlot.Series.LineSeries) Then
                    Dim lineSeries As OxyPlot.Series.LineSeries = CType(Item, OxyPlot.Series.LineSeries)
                    RequestDiagramData(lineSeries.Tag.ToString, usedVonDate, usedBisDate)
                ElseIf Item.GetType Is GetType(OxyPlot.Series.ColumnSeries) Then
                    Dim barSeries As OxyPlot.Series.ColumnSeries = CType(Item, OxyPlot.Series.ColumnSeries)
                    RequestDiagramData(barSeries.Tag.ToString, usedVonDate, usedBisDate)
                End If
            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When parsing fails, the error is logged and Nothing is returned, which for TimeSpan is
    ''' TimeSpan.Zero.
    ''' </summary>
    Private Function GetTimeSpanFromString(ByVal timeString As String) As TimeSpan
        Try
            Return TimeSpan.FromSeconds(Double.Parse(timeString))
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Appends "Black" amount times to the caller's list, changing it in place. A Nothing list is
    ''' left alone.
    ''' </summary>
    Private Sub FillMissingSeriesColors(ByVal amount As Integer, ByRef colors As List(Of String))
        Try
            If colors Is Nothing Then Exit Sub
            For i As Integer = 0 To amount - 1
                colors.Add("Black")
            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Live update for a line series. It appends the data key's newest value and time, sorts again
    ''' only when the new point is older than the last one, and widens the time axis when the point
    ''' lies past its absolute maximum. It redraws only when the user has not zoomed or panned. It
    ''' is attached only when ShowLiveChanges is on.
    ''' </summary>
    Private Sub DKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        Try
            If Not AreLiveChangesActive Then Exit Sub
            ' Exact type check, so a subclass of clsDataKonfig is ignored.
            If Not sender.GetType Is GetType(clsDataKonfig) Then Exit Sub
            Dim myDk As clsDataKonfig = CType(sender, clsDataKonfig)
            Dim seriesItemSource As ConcurrentQueue(Of OxyPlot.DataPoint) = GetSeriesItemSource(myDk.sName)
            If seriesItemSource Is Nothing Then Exit Sub

            ' An empty series (an empty answer) has no last point; the default one lies before any
            ' new point.
            Dim lastDPBeforeAdding As OxyPlot.DataPoint = seriesItemSource.LastOrDefault
            Dim lastDPValue As Double = myDk.lastvaluenumeric
            Dim lastDPDate As Double = DateTimeAxis.ToDouble(myDk.lastvalueupdate)
            Dim newDP As New OxyPlot.DataPoint(lastDPDate, lastDPValue)
            seriesItemSource.Enqueue(newDP)
            ' The line joins points in queue order, so an older point forces a sorted copy, which
            ' must become the new ItemsSource because the old queue is no longer used by the
            ' series. The cast limits this path to line series.
            If lastDPBeforeAdding.X > newDP.X Then
                seriesItemSource = New ConcurrentQueue(Of OxyPlot.DataPoint)(seriesItemSource.OrderBy(Function(item) item.X))
                CType(MyModel.Series.First(Function(series) series.Tag.ToString.Equals(myDk.sName)), OxyPlot.Series.LineSeries).ItemsSource = seriesItemSource
            End If
            ' The zoom state is read before AbsoluteMaximum grows. After widening, an unzoomed
            ' axis would itself count as zoomed, because its visible maximum would lie below the
            ' new limit.
            Dim currAxis As Axis = MyModel.Axes.FirstOrDefault(Function(axis) axis.Position = AxisPosition.Bottom)
            Dim isZoomed As Boolean = IsAxisZoomed(currAxis)
            ' Example: with the absolute maximum at 10:00 and a value at 10:05, BisDate and the
            ' limit move to 10:05 and, when not zoomed, the view becomes VonDate..10:05.
            If currAxis.AbsoluteMaximum < lastDPDate Then
                BisDate = myDk.lastvalueupdate
                currAxis.AbsoluteMaximum = lastDPDate

                If Not isZoomed Then currAxis.Zoom(DateTimeAxis.ToDouble(VonDate), lastDPDate)
            End If
            ' A zoomed view is not redrawn, so the user's window stays as it is, and the new point
            ' appears on the next redraw.
            If Not isZoomed Then MyModel.InvalidatePlot(updateData:=True)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the point queue of the series whose Tag equals the key name. It logs and returns
    ''' Nothing when no series has that Tag or the source cannot be cast to a ConcurrentQueue of
    ''' DataPoint.
    ''' </summary>
    Private Function GetSeriesItemSource(seriesDK As String) As ConcurrentQueue(Of OxyPlot.DataPoint)
        Try
            'Find item source from Model.Series
            Dim seriesItem As OxyPlot.Series.Series = MyModel.Series.FirstOrDefault(Function(series) series.Tag.ToString.Equals(seriesDK))
            If seriesItem.GetType Is GetType(OxyPlot.Series.LineSeries) Then Return CType(CType(seriesItem, OxyPlot.Series.LineSeries).ItemsSource, ConcurrentQueue(Of OxyPlot.DataPoint))
            If seriesItem.GetType Is GetType(OxyPlot.Series.ColumnSeries) Then Return CType(CType(seriesItem, OxyPlot.Series.ColumnSeries).ItemsSource, ConcurrentQueue(Of OxyPlot.DataPoint))
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' True when the visible range is narrower than the absolute limits on either side, which
    ''' covers both zoom and pan. Example: absolute 0..100 with visible 0..80 counts as zoomed. On
    ''' an exception, such as a Nothing axis, it logs and returns False.
    ''' </summary>
    Private Function IsAxisZoomed(axis As Axis) As Boolean
        Try
            If axis.AbsoluteMinimum < axis.ActualMinimum OrElse axis.ActualMaximum < axis.AbsoluteMaximum Then
                'The axis is zoomed/panned
                Return True
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return False
    End Function
    Private Sub ResetZoom_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            ResetZoom()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the configured Von/Bis range and reloads all series. It then turns live updates
    ''' back on and, if a timer exists, auto refresh with its indicator.
    ''' </summary>
    Private Sub ResetAll_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            VonDate = ConvStringToDate(Von, DiagramFromTo.von)
            BisDate = ConvStringToDate(Bis, DiagramFromTo.bis)

            Reload()

            AreLiveChangesActive = True

            'activate Autorefresh
            If Me.IsTimerSet Then
                IsTimerActive = True
                RefreshActive_Grid.Visibility = Visibility.Visible
                RefreshInactive_Grid.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the time axis to its full range, redraws, and brings the scrollbar in line with the
    ''' new view.
    ''' </summary>
    Private Sub ResetZoom()
        Try
            MyModel.Axes.FirstOrDefault(Function(ax) ax.Position = AxisPosition.Bottom).Reset()
            MyModel.InvalidatePlot(updateData:=True)
            CalculateAndUpdateScrollbarValues()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one CSV file per series into a chosen folder, named after the data key. Line charts
    ''' export each series' current ItemsSource, and bar charts export the wrapper's raw points,
    ''' including NaN gap entries added in fill mode. A series with no data is skipped, but an empty
    ''' file name stops the export of all remaining series.
    ''' </summary>
    Private Sub SaveData_Button_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            Dim folderDialog As New Forms.FolderBrowserDialog With {.Description = SiMon_Languages.Resources.choose_folder_to_save_data}
            Dim result As Forms.DialogResult = folderDialog.ShowDialog
            If result <> Forms.DialogResult.OK Then Exit Sub
            Dim savePath As String = folderDialog.SelectedPath
            If String.IsNullOrWhiteSpace(savePath) Then Exit Sub

            If ChartType.Equals("Line", StringComparison.InvariantCultureIgnoreCase) Then

                Dim series As IEnumerable(Of OxyPlot.Series.Series) = MyModel.Series
                For Each item In series
                    If TypeOf (item) Is OxyPlot.Series.LineSeries Then
                        'LineSeries
                        Dim lineS As OxyPlot.Series.LineSeries = CType(item, OxyPlot.Series.LineSeries)
                        Dim dataColl As IEnumerable(Of OxyPlot.DataPoint) = lineS.ItemsSource
                        Dim dataString As String = CreateDataString(dataColl)
                        If String.IsNullOrWhiteSpace(dataString) Then
                            Logging.LogInfo(SiMon_Languages.Resources.couldn_t_export_data_string_empty)
                            Continue For
                        End If
                        Dim fileName As String = item.Tag.ToString
                        If String.IsNullOrWhiteSpace(fileName) Then
                            Logging.LogInfo(SiMon_Languages.Resources.file_name_was_empty)
                            Exit Sub
                        End If
                        Dim saveLocation As String = System.IO.Path.Combine(savePath, fileName + ".csv")
                        SaveData(saveLocation, dataString)
                    End If
                Next
            ElseIf ChartType.Equals("Bar", StringComparison.InvariantCultureIgnoreCase) Then
                For Each wr In ColumnSeriesList
                    'ColumnsSeries
                    Dim dataColl As IEnumerable(Of OxyPlot.DataPoint) = wr.ValueColl
                    Dim dataString As String = CreateDataString(dataColl)
                    If String.IsNullOrWhiteSpace(dataString) Then
                        Logging.LogInfo(SiMon_Languages.Resources.couldn_t_export_data_string_empty)
                        Continue For
                    End If
                    Dim fileName As String = wr.MyDK.sName
                    If String.IsNullOrWhiteSpace(fileName) Then
                        Logging.LogInfo(SiMon_Languages.Resources.file_name_was_empty)
                        Exit Sub
                    End If
                    Dim saveLocation As String = System.IO.Path.Combine(savePath, fileName + ".csv")
                    SaveData(saveLocation, dataString)
                Next

            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one line per point: the X converted back to a DateTime in the current culture's
    ''' default format, a semicolon, then Y. It returns an empty string for an empty collection or
    ''' on an error, and the caller treats that as nothing to export.
    ''' </summary>
    Private Function CreateDataString(dataColl As IEnumerable(Of OxyPlot.DataPoint)) As String
        Dim exportString As String = ""
        Try
            Dim strBuilder As StringBuilder = New StringBuilder

            For Each item As OxyPlot.DataPoint In dataColl
                Dim xValueDate As String = DateTimeAxis.ToDateTime(item.X).ToString
                Dim myLine As String = $"{xValueDate};{item.Y}"
                strBuilder.Append(myLine)
                strBuilder.AppendLine()
            Next
            exportString = strBuilder.ToString
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return exportString
    End Function
    ''' <summary>
    ''' File.WriteAllText creates the file or overwrites an existing one. Failures are logged, and
    ''' the export goes on with the next series.
    ''' </summary>
    Private Sub SaveData(location As String, dataString As String)
        Try
            System.IO.File.WriteAllText(location, dataString)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads with the range picked in the date pickers and freezes the view. Live values are
    ''' ignored and, if a timer exists, its ticks are ignored, until ResetAll turns them back on.
    ''' </summary>
    Private Sub btReloadWithNewDates_Click(sender As Object, e As RoutedEventArgs)
        Try
            Reload()
            'deactivate live changes handler
            AreLiveChangesActive = False

            If Me.IsTimerSet Then
                IsTimerActive = False
                RefreshActive_Grid.Visibility = Visibility.Visible
                RefreshInactive_Grid.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure the pickers' start is not after their end, requests every series for
    ''' VonDate..BisDate, and sets the axis limits to that range before the answers arrive.
    ''' </summary>
    Private Sub Reload()
        Try
            DateValueChanged(False)
            For Each item As OxyPlot.Series.Series In MyModel.Series
                If item.GetType Is GetType(OxyPlot.Series.LineSeries) Then
                    Dim lineSeries As OxyPlot.Series.LineSeries = TryCast(item, OxyPlot.Series.LineSeries)
                    RequestDiagramData(lineSeries.Tag.ToString, VonDate, BisDate)
                ElseIf item.GetType Is GetType(OxyPlot.Series.ColumnSeries) Then
                    Dim barSeries As OxyPlot.Series.ColumnSeries = TryCast(item, OxyPlot.Series.ColumnSeries)
                    RequestDiagramData(barSeries.Tag.ToString, VonDate, BisDate)
                End If
            Next
            SetAbsoluteMinAndMax(DateTimeAxis.ToDouble(VonDate), DateTimeAxis.ToDouble(BisDate))
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sets the time axis' absolute limits and, if the user had not zoomed or panned, zooms to
    ''' them. The change is queued at Background priority on the control's dispatcher, so it can run
    ''' after the caller returns, and the zoom test is made inside that queued action.
    ''' </summary>
    Private Sub SetAbsoluteMinAndMax(newMin As Double, newMax As Double)
        Try
            ' And binds tighter than OrElse, so the test reads (both zero) or (both equal).
            ' Example: min = max = 5 becomes Date.MinValue..Date.MaxValue.
            If newMin = 0 And newMax = 0 OrElse newMin = newMax Then
                newMin = DateTimeAxis.ToDouble(Date.MinValue)
                newMax = DateTimeAxis.ToDouble(Date.MaxValue)
            End If
            If MyModel Is Nothing OrElse MyModel.Axes Is Nothing OrElse MyModel.Axes.Count = 0 Then Exit Sub
            Dim currAxis As Axis = MyModel.Axes.Where(Function(axis) axis.Position = AxisPosition.Bottom).FirstOrDefault
            If currAxis IsNot Nothing OrElse
                    currAxis Is GetType(DateTimeAxis) OrElse currAxis Is GetType(CategoryAxis) Then
                MyDispatcher.BeginInvoke(New Action(Sub()
                                                        Dim isZoomed As Boolean = IsAxisZoomed(currAxis)
                                                        currAxis.AbsoluteMaximum = newMax
                                                        currAxis.AbsoluteMinimum = newMin
                                                        If Not isZoomed Then
                                                            currAxis.Zoom(newMin, newMax)
                                                            MyModel.InvalidatePlot(updateData:=True)
                                                        End If
                                                    End Sub), DispatcherPriority.Background)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A transparent mouse layer over the plot receives all pointer input. These handlers only pass
    ''' it on to the Handle methods below.
    ''' </summary>
    Private Sub MouseCatcher_MouseMove(sender As Object, e As MouseEventArgs)
        HandleMouseMove(e)
    End Sub

    Private Sub MouseCatcher_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        HandleMouseWheel(e)
    End Sub

    ''' <summary>
    ''' A double click arrives with ClickCount 2 and resets the zoom. The first click has already
    ''' started a selection, which HandleMouseLeftDouble ends through HandleMouseLeave.
    ''' </summary>
    Private Sub MouseCatcher_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount > 1 Then
                HandleMouseLeftDouble()
            Else
                HandleMouseLeftDown(e)
            End If
        ElseIf e.ChangedButton = MouseButton.Right Then
            HandleMouseRightDown(e)
        End If
    End Sub

    Private Sub MouseCatcher_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            HandleMouseLeftUp(e)
        ElseIf e.ChangedButton = MouseButton.Right Then
            HandleMouseRightUp(e)
        End If

    End Sub

    Private Sub MouseCatcher_MouseLeave(sender As Object, e As MouseEventArgs)
        HandleMouseLeave()
    End Sub

    ''' <summary>
    ''' This Sub is used to start the selectionProcess
    ''' </summary>
    Private Sub HandleMouseLeftDown(e As MouseButtonEventArgs)
        Try
            Dim pos As Point = e.GetPosition(PlotGrid)
            selectionStartPoint = pos
            selectionEndPoint = pos
            ' The selection band starts zero wide at the pointer and is placed within PlotGrid by
            ' its left margin.
            Selection_Grid.Margin = New Thickness(pos.X, 0, 0, 0)
            ' LimeGreen at alpha 128 is about half transparent, so the plot stays visible under
            ' the band.
            Selection_Grid.Background = ParseToBrush("LimeGreen", 128)
            Selection_Grid.Visibility = Visibility.Visible
            currentlySelecting = True
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts panning from the pointer position. It hides the hover highlights, which would
    ''' otherwise sit at stale positions while the axis moves.
    ''' </summary>
    Private Sub HandleMouseRightDown(e As MouseButtonEventArgs)
        Try
            currentlyPanning = True
            panningStartPoint = e.GetPosition(PlotGrid)
            Me.RemoveHighlights()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' This Sub is used to check if the selectionProcess is active and call relevant code depending on that. Is also used for panning-handling
    ''' </summary>
    Private Sub HandleMouseMove(e As MouseEventArgs)
        Try
            Dim pos As Point = e.GetPosition(PlotGrid)
            Dim pos2 As New OxyPlot.ScreenPoint(pos.X, pos.Y)
            ' While selecting, the band grows right by widening, or left by moving its left margin
            ' to the pointer. Example: start at 200 and pointer at 150 give margin 150 and width
            ' 50.
            If currentlySelecting Then
                If pos.X > selectionStartPoint.X Then
                    Dim newWidth As Double = pos.X - selectionStartPoint.X
                    Selection_Grid.Width = newWidth
                ElseIf pos.X < selectionStartPoint.X Then
                    Selection_Grid.Margin = New Thickness(pos.X, 0, 0, 0)
                    Selection_Grid.Width = selectionStartPoint.X - pos.X
                End If
                selectionEndPoint = pos
                Exit Sub

            ElseIf currentlyPanning Then
                ' Pans by the distance moved since the previous move event, then makes the current
                ' position the new start, so each event applies only its own increment. updateData
                ' False redraws without reading the series data again.
                Dim currXAxis As Axis = GetCurrentXAxis()
                If currXAxis Is Nothing Then Exit Sub
                Dim panValueX As Double = pos.X - panningStartPoint.X
                currXAxis.Pan(panValueX)
                MyModel.InvalidatePlot(updateData:=False)
                panningStartPoint = pos
                CalculateAndUpdateScrollbarValues()
            Else
                ' With no button held, hovering moves the dashed vertical line to the pointer and
                ' highlights the nearest point of each series.
                SetHighlights(pos2)
                Highlight_Dash.Margin = New Thickness(pos.X, 0, 0, 0)
                Highlight_Dash.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends a selection: both pixel ends become time-axis values, and the axis zooms to the span
    ''' between them in either drag direction. A click without a drag, where both values are equal,
    ''' only hides the band. The argument is not read, so HandleMouseLeave passes Nothing.
    ''' </summary>
    Private Sub HandleMouseLeftUp(e As MouseButtonEventArgs)
        Try
            If currentlySelecting Then
                Dim selectionMinX As Double
                Dim selectionMaxX As Double
                Dim currXAxis As Axis = GetCurrentXAxis()
                selectionMinX = PointToPlotModelXValue(selectionStartPoint)
                selectionMaxX = PointToPlotModelXValue(selectionEndPoint)

                If selectionMinX < selectionMaxX Then
                    currXAxis.Zoom(selectionMinX, selectionMaxX)
                    CalculateMajorStep()
                ElseIf selectionMinX > selectionMaxX Then
                    currXAxis.Zoom(selectionMaxX, selectionMinX)
                    CalculateMajorStep()
                Else
                    Selection_Grid.Visibility = Visibility.Collapsed
                    currentlySelecting = False
                    Exit Sub
                End If
                MyModel.InvalidatePlot(updateData:=False)
                CalculateAndUpdateScrollbarValues()
                Selection_Grid.Width = 0
                Selection_Grid.Visibility = Visibility.Collapsed
                currentlySelecting = False

                Me.RemoveHighlights()
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Ends any selection or pan, resets the zoom, and recomputes the label step for the bar chart.
    ''' </summary>
    Private Sub HandleMouseLeftDouble()
        Try
            HandleMouseLeave()
            ResetZoom()
            CalculateMajorStep()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts a pixel point to a data X through the first series' inverse transform, which uses
    ''' that series' axes. With no series it returns 0, the value of Nothing for a Double.
    ''' </summary>
    Private Function PointToPlotModelXValue(p As Point) As Double
        Try

            Dim item As OxyPlot.Series.Series = MyModel.Series.FirstOrDefault
            If item IsNot Nothing Then
                Dim dp As OxyPlot.DataPoint
                If item.GetType Is GetType(OxyPlot.Series.LineSeries) Then
                    dp = CType(item, LineSeries).InverseTransform(New OxyPlot.ScreenPoint(p.X, p.Y))
                ElseIf item.GetType Is GetType(OxyPlot.Series.ColumnSeries) Then
                    dp = CType(item, ColumnSeries).InverseTransform(New OxyPlot.ScreenPoint(p.X, p.Y))
                End If
                Return dp.X
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function

    Private Sub HandleMouseRightUp(e As MouseButtonEventArgs)
        Try
            If currentlyPanning Then
                currentlyPanning = False
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaving the chart finishes an open selection as if the button had been released, so a drag
    ''' that ends outside still zooms. It then clears all mouse state and highlights.
    ''' </summary>
    Private Sub HandleMouseLeave()
        Try
            If currentlySelecting Then HandleMouseLeftUp(Nothing)
            currentlyPanning = False
            currentlySelecting = False
            Selection_Grid.Visibility = Visibility.Collapsed
            Me.RemoveHighlights()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the wheel event to the plot view for OxyPlot's own wheel handling; only the time
    ''' axis can zoom, since the value axis has zoom disabled. It then updates the scrollbar and,
    ''' for bars, the label step.
    ''' </summary>
    Private Sub HandleMouseWheel(e As MouseWheelEventArgs)
        Try
            Me.RemoveHighlights()
            MainModel_PlotView.RaiseEvent(e)
            CalculateAndUpdateScrollbarValues()
            If ChartType = "Bar" Then
                CalculateMajorStep()
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Derives the scrollbar's thumb size and position from the time axis. It runs after every zoom
    ''' or pan, so the scrollbar mirrors the visible window.
    ''' </summary>
    Private Sub CalculateAndUpdateScrollbarValues()
        Try
            Dim currXAxis As Axis = GetCurrentXAxis()
            If currXAxis Is Nothing Then Exit Sub
            Dim currZoomFactor As Double = CalculateZoomFactor(currXAxis)
            Dim position As Double = CalculatePosition(currXAxis)
            UpdateScrollBar(currZoomFactor, position)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Share of the absolute range that is visible. Example: absolute 0..100 with visible 20..45
    ''' gives 0.25, and 1 means not zoomed. Errors are logged and rethrown.
    ''' </summary>
    Private Function CalculateZoomFactor(myAxis As Axis) As Double
        Try
            Dim axisWidth As Double = myAxis.AbsoluteMaximum - myAxis.AbsoluteMinimum
            Return (myAxis.ActualMaximum - myAxis.ActualMinimum) / axisWidth
        Catch ex As Exception
            Logging.LogError(ex)
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Where the visible window sits within the distance it can travel, from 0 at the start to 1 at
    ''' the end. Example: absolute 0..100, visible 20..45: left 0.2, right 0.55, zoomFactor 0.25, so
    ''' 0.2 / 0.75 ≈ 0.267. When nothing is zoomed the divisor is 0, and UpdateScrollBar does not
    ''' use the position in that case.
    ''' </summary>
    Private Function CalculatePosition(myAxis As Axis) As Double
        Try
            Dim axisWidth As Double = myAxis.AbsoluteMaximum - myAxis.AbsoluteMinimum

            Dim epsilon As Double = 0.0
            If Math.Abs(myAxis.ActualMinimum - myAxis.AbsoluteMinimum) < epsilon Then Return 0
            If Math.Abs(myAxis.ActualMaximum - myAxis.AbsoluteMaximum) < epsilon Then Return 1

            'left edge of visible window relative to axis
            Dim leftEdgeFromAxisStart As Double = (myAxis.ActualMinimum - myAxis.AbsoluteMinimum) / axisWidth
            Dim rightEdgeFromAxisEnd As Double = (myAxis.AbsoluteMaximum - myAxis.ActualMaximum) / axisWidth
            Dim zoomFactor As Double = 1 - rightEdgeFromAxisEnd - leftEdgeFromAxisStart
            Return leftEdgeFromAxisStart / (1 - zoomFactor)
        Catch ex As Exception
            Logging.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Maps the zoom factor to ViewportSize so that the thumb's share of the track equals the
    ''' visible share. Example: z = 0.25 gives 0.25 / 0.75 ≈ 0.333, and with a track range of 1 the
    ''' thumb covers 0.333 / 1.333 = 0.25 of it. A factor of 1 or more makes the thumb fill the
    ''' track, and the value is not set then.
    ''' </summary>
    Private Sub UpdateScrollBar(zoomFactor As Double, position As Double)
        Try
            If zoomFactor < 0 Then
                OxyPlot_ScrollBar.ViewportSize = 0
            ElseIf zoomFactor < 1 Then
                OxyPlot_ScrollBar.ViewportSize = zoomFactor / (1 - zoomFactor)
                OxyPlot_ScrollBar.Value = position
            Else
                OxyPlot_ScrollBar.ViewportSize = Double.MaxValue
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inverse of CalculatePosition: it keeps the current zoom width and moves the window start to
    ''' AbsoluteMinimum + width × value × (1 − z). Example: absolute 0..100, z 0.25 and value 0.267
    ''' give a start of 20 and the window 20..45.
    ''' </summary>
    Private Sub OxyPlot_ScrollBar_Scroll(sender As Object, e As ScrollEventArgs)
        Try
            Dim currXAxis As Axis = GetCurrentXAxis()
            If currXAxis Is Nothing Then Exit Sub
            Dim scrollbarValue As Double = e.NewValue
            Dim comboZoomFactor As Double = CalculateZoomFactor(currXAxis)
            Dim axisWidth As Double = currXAxis.AbsoluteMaximum - currXAxis.AbsoluteMinimum
            Dim tempFactor As Double = scrollbarValue - (scrollbarValue * comboZoomFactor)
            Dim newZoomMin As Double = (axisWidth * tempFactor) + currXAxis.AbsoluteMinimum
            Dim newZoomWidth As Double = axisWidth * comboZoomFactor
            currXAxis.Zoom(newZoomMin, newZoomMin + newZoomWidth)
            MyModel.InvalidatePlot(updateData:=False)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each series with data, finds the point nearest the pointer's X. When that point lies in
    ''' the visible range, it shows the highlight shape and writes the point's time and value into
    ''' the legend. Empty series are skipped because the nearest-point search uses Aggregate without
    ''' a seed, which throws on an empty sequence.
    ''' </summary>
    Private Sub SetHighlights(pos As OxyPlot.ScreenPoint)
        Try
            If MyModel.Series Is Nothing OrElse MyModel.Series.Count = 0 Then Exit Sub
            For i As Integer = 0 To MyModel.Series.Count - 1
                Dim seriesItem As OxyPlot.Series.Series = MyModel.Series(i)
                If IsSeriesNullOrEmpty(seriesItem) OrElse seriesItem.Tag Is Nothing Then Continue For

                Dim nearestPoint As OxyPlot.DataPoint? = Nothing
                ' Uses the model's current X and Y axes, so X is a time value for line charts and
                ' a category position for bar charts.
                Dim inversePos As OxyPlot.DataPoint = InverseTransform(pos)
                If seriesItem.GetType Is GetType(OxyPlot.Series.LineSeries) Then

                    nearestPoint = GetNearestLineSeriesPointFromX(CType(seriesItem, OxyPlot.Series.LineSeries), inversePos.X)
                    If nearestPoint.HasValue AndAlso IsDataPointVisible(nearestPoint.Value) Then
                        DrawHighlightEllipse(seriesItem, nearestPoint, i)
                        UpdateLegend(seriesItem, nearestPoint)
                    End If
                ElseIf seriesItem.GetType Is GetType(OxyPlot.Series.ColumnSeries) Then
                    Dim columnSeries As ColumnSeries = CType(seriesItem, OxyPlot.Series.ColumnSeries)
                    Dim categoryIndex As Integer? = GetNearestColumnSeriesIndexFromX(columnSeries, inversePos.X)
                    If categoryIndex Is Nothing Then Continue For

                    ' For bars, the found index reads the series' column items, and the highlight
                    ' point becomes (category index, value).
                    Dim categoryIndexValue As Integer = categoryIndex
                    Dim itemSource As List(Of ColumnItem) = CType(columnSeries.ItemsSource, List(Of ColumnItem))

                    If itemSource Is Nothing Or Not itemSource.Any Then Continue For
                    Dim value As Double = itemSource.ElementAt(categoryIndexValue).Value
                    nearestPoint = New DataPoint(categoryIndexValue, value)
                    If nearestPoint.HasValue AndAlso IsDataPointVisible(nearestPoint.Value) Then
                        DrawHighlightRectangle(seriesItem, categoryIndexValue)
                        UpdateLegend(seriesItem, nearestPoint)
                    End If
                End If

            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On a category axis only whole category indices inside the visible range count: visible
    ''' -0.5..3.7 accepts 0 to 3. On a time axis the point must lie between the visible minimum and
    ''' maximum, ends included. Any other axis type gives False.
    ''' </summary>
    Private Function IsDataPointVisible(dp As DataPoint) As Boolean
        Try
            Dim currXAxis As Axis = GetCurrentXAxis()
            If currXAxis.GetType Is GetType(CategoryAxis) Then
                Dim catAxis As CategoryAxis = CType(currXAxis, CategoryAxis)
                If Math.Ceiling(catAxis.ActualMinimum) <= dp.X AndAlso dp.X <= Math.Floor(catAxis.ActualMaximum) Then Return True
                Return False
            ElseIf currXAxis.GetType Is GetType(DateTimeAxis) Then
                Dim dateTimeAx As DateTimeAxis = CType(currXAxis, DateTimeAxis)
                If dateTimeAx.ActualMinimum <= dp.X AndAlso dp.X <= dateTimeAx.ActualMaximum Then Return True
                Return False
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Pixel offset from a category's centre to the centre of the column at seriesIndex, for
    ''' columns drawn side by side. Example: width 10 and 3 series give -15 + 5 = -10 for index 0, 0
    ''' for index 1 and 10 for index 2.
    ''' </summary>
    Private Function CalculateHighlightOffset(singleColumnWidth As Double, seriesCount As Integer, seriesIndex As Integer) As Double
        Dim offset As Double = 0
        Try
            'First Offset is from center of columns to the outermost left series. 
            Dim widthOfColumns As Double = singleColumnWidth * seriesCount
            offset -= widthOfColumns / 2
            'Next from outermost left series to correct series
            For i As Integer = 0 To seriesIndex - 1
                offset += singleColumnWidth
            Next
            'And from left border to center of series column
            offset += singleColumnWidth / 2
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return offset
    End Function
    ''' <summary>
    ''' Centres that series' 14 px ellipse on the point's screen position by subtracting half its
    ''' size from the margin.
    ''' </summary>
    Private Sub DrawHighlightEllipse(series As OxyPlot.Series.Series, dataPoint As OxyPlot.DataPoint?, seriesIndex As Integer)
        Try
            Dim screenPointTmp As ScreenPoint? = TransformDataPointToScreenPoint(series, dataPoint.Value)

            If screenPointTmp Is Nothing Then Exit Sub

            Dim screen_p As OxyPlot.ScreenPoint = screenPointTmp.Value

            'Highlighting point needs to be inside plot area margins -> if not, it would possibly overlap with axises
            If Not MyModel.PlotArea.Contains(screen_p) Then Exit Sub

            Dim highlightControl = EllipsesList(seriesIndex)
            highlightControl.Margin = New Thickness(screen_p.X - highlightControl.Width / 2, screen_p.Y - highlightControl.Height / 2, 0, 0)
            highlightControl.Visibility = Visibility.Visible
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Places a column-wide, half-transparent rectangle over one column. It starts at the
    ''' category's centre and shifts by the column offset. The series index for the offset is
    ''' reduced by earlier series that have no value in that category, while the rectangle is chosen
    ''' by the series' own position.
    ''' </summary>
    Private Sub DrawHighlightRectangle(series As OxyPlot.Series.Series, catIndex As Integer)
        Try
            Dim itemSource As List(Of ColumnItem) = CType(CType(series, ColumnSeries).ItemsSource, List(Of ColumnItem))

            If itemSource Is Nothing Or Not itemSource.Any Then Exit Sub
            Dim value As Double = itemSource.ElementAt(catIndex).Value
            Dim columnPoint = New DataPoint(catIndex, value)
            Dim screenPointTmp As ScreenPoint? = TransformDataPointToScreenPoint(series, columnPoint)
            If screenPointTmp Is Nothing Then Exit Sub

            Dim screen_p As OxyPlot.ScreenPoint = screenPointTmp.Value

            Dim columnSeriesListIndex As Integer = MyModel.Series.IndexOf(series)
            Dim seriesIndex As Integer = CalculateHighlightSeriesIndex(columnSeriesListIndex, catIndex)
            Dim seriesCount As Integer = MyModel.Series.Count
            Dim singleColumnWidth As Double = CalculateColumnWidth()

            ' With one series the column sits at the category centre, so no offset applies. With
            ' an odd count, the middle series also keeps the centre.
            If seriesCount <> 1 Then
                'bypass centererror for example if currentseries is not seriescount/2 but seriescount is even
                If seriesCount > 1 And seriesCount Mod 2 = 1 And columnSeriesListIndex = (seriesCount \ 2) Then
                Else
                    Dim offSet As Double = CalculateHighlightOffset(singleColumnWidth, seriesCount, seriesIndex)
                    Dim newX As Double = screenPointTmp.Value.X + offSet
                    screen_p = New ScreenPoint(newX, screenPointTmp.Value.Y)
                End If
            End If

            Dim rect As Rectangle = RectangleList.ElementAt(columnSeriesListIndex)
            If rect Is Nothing Then Exit Sub

            rect.Width = singleColumnWidth
            rect.Margin = New Thickness(screen_p.X - singleColumnWidth / 2, MyModel.PlotArea.Top, 0, 0)
            rect.Visibility = Visibility.Visible
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Pixel width of one column: the axis' pixels per category, times the share not taken by the
    ''' gap, divided among the series. Example: 400 px over 4 categories is 100 px each; GapWidth 1
    ''' gives a gap share of 0.5, leaving 50 px for 2 series, 25 px each. It returns 0 when the
    ''' visible range has zero width.
    ''' </summary>
    Private Function CalculateColumnWidth() As Double

        Dim result As Double = 0.0

        Try
            Dim seriesCount As Integer = MyModel.Series.Count
            Dim currXAxis As CategoryAxis = GetCurrentXAxis()
            Dim currYAxis As LinearAxis = CType(GetCurrentYAxis(), LinearAxis)
            Dim valueRange As Double = currXAxis.ActualMaximum - currXAxis.ActualMinimum

            If valueRange = 0 Then Return 0
            Dim maxRightEnd As ScreenPoint = currXAxis.Transform(currXAxis.ActualMaximum, 0, currYAxis)
            Dim minLeftEnd As ScreenPoint = currXAxis.Transform(currXAxis.ActualMinimum, 0, currYAxis)

            Dim bottomXValueWidth As Double = (maxRightEnd.X - minLeftEnd.X) / valueRange

            'calculate spacing between Categories
            Dim gapPercentage As Double = currXAxis.GapWidth / (currXAxis.GapWidth + 1)
            result = (1 - gapPercentage) * bottomXValueWidth / seriesCount
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Counts the series before seriesIndex that have no column in category catIndex (no wrapper,
    ''' no items, or a NaN value) and subtracts them. Example: index 2, where series 1 is NaN in
    ''' that category, gives 1. On an error it returns the index unchanged.
    ''' </summary>
    Private Function CalculateHighlightSeriesIndex(seriesIndex As Integer, catIndex As Integer) As Integer
        Try
            Dim skippedSeries As Integer = 0
            For i As Integer = 0 To seriesIndex - 1
                Dim currSeries As ColumnSeries = CType(MyModel.Series.ElementAt(i), ColumnSeries)
                Dim currWrapper As ColumnSeriesWrapper = ColumnSeriesList.FirstOrDefault(Function(wr) wr.MyDK.sName.Equals(currSeries.Tag))
                If currWrapper Is Nothing Then
                    skippedSeries += 1
                    Continue For
                End If
                Dim itemSource As List(Of ColumnItem) = currWrapper.CurrValueColl
                If itemSource Is Nothing OrElse Not itemSource.Any Then
                    skippedSeries += 1
                    Continue For
                End If
                ' Finds this category's item by CategoryIndex, which UpdateColumnChartValues sets
                ' to the category position.
                Dim isNaN As Boolean = Double.IsNaN(itemSource.FirstOrDefault(Function(ci) ci.CategoryIndex = catIndex).Value)
                If isNaN Then skippedSeries += 1
            Next
            Return seriesIndex - skippedSeries
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return seriesIndex
    End Function
    ''' <summary>
    ''' Hides the dash, every ellipse and every rectangle. It is called before each change of view,
    ''' so no mark stays at a stale position.
    ''' </summary>
    Private Sub RemoveHighlights()
        Try
            Highlight_Dash.Visibility = Visibility.Collapsed
            EllipsesList.ForEach(Sub(x)
                                     x.Visibility = Visibility.Collapsed
                                 End Sub)
            RectangleList.ForEach(Sub(x)
                                      x.Visibility = Visibility.Collapsed
                                  End Sub)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the work to the line or column nearest-point search according to the series' exact
    ''' type. Any other type gives Nothing.
    ''' </summary>
    Private Function GetNearestSeriesPointFromX(series As OxyPlot.Series.Series, X As Double) As OxyPlot.DataPoint?
        If series Is Nothing Then Return Nothing
        If series.GetType Is GetType(OxyPlot.Series.LineSeries) Then
            Dim lineSeries As OxyPlot.Series.LineSeries = CType(series, OxyPlot.Series.LineSeries)
            Return GetNearestLineSeriesPointFromX(lineSeries, X)
        ElseIf series.GetType Is GetType(OxyPlot.Series.ColumnSeries) Then
            Dim columnSeries As OxyPlot.Series.ColumnSeries = CType(series, OxyPlot.Series.ColumnSeries)

            Return GetNearestColumnSeriesPointFromX(columnSeries, X)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Linear scan that keeps the point nearer to X. On a tie the later point wins, because the
    ''' comparison is strict. It throws on an empty queue, so callers check for data first.
    ''' </summary>
    Private Function GetNearestLineSeriesPointFromX(series As OxyPlot.Series.LineSeries, X As Double) As OxyPlot.DataPoint?
        If series Is Nothing Then Return Nothing
        Dim itemSource As ConcurrentQueue(Of OxyPlot.DataPoint) = CType(series.ItemsSource, ConcurrentQueue(Of OxyPlot.DataPoint))

        If itemSource Is Nothing Then Return Nothing

        Return itemSource.Aggregate(Function(a, b) IIf(Math.Abs(a.X - X) < Math.Abs(b.X - X), a, b))
    End Function
    ''' <summary>
    ''' Returns the wrapper's raw point at the nearest non-NaN position.
    ''' </summary>
    Private Function GetNearestColumnSeriesPointFromX(series As OxyPlot.Series.ColumnSeries, X As Double) As OxyPlot.DataPoint?
        If series Is Nothing Then Return Nothing
        Dim wrapper As ColumnSeriesWrapper = ColumnSeriesList.FirstOrDefault(Function(wr) wr.MyDK.sName = series.Tag)
        If wrapper Is Nothing OrElse wrapper.ValueColl Is Nothing Then Return Nothing
        Dim catIndex As Integer? = GetNearestColumnSeriesIndexFromX(wrapper.Series, X)
        If catIndex Is Nothing Then Return Nothing

        Return wrapper.ValueColl.ElementAt(catIndex.Value)
    End Function

    ''' <summary>
    ''' Among positions 0..n-1 of the wrapper's point list whose Y is not NaN, picks the one nearest
    ''' X, reading X as a category position. Example: X 2.4 with position 2 being NaN leaves 0, 1
    ''' and 3, and 3 is nearest at a distance of 0.6. It returns Nothing when the series has no
    ''' wrapper or no points.
    ''' </summary>
    Private Function GetNearestColumnSeriesIndexFromX(series As OxyPlot.Series.ColumnSeries, X As Double) As Integer?
        Dim wrapper As ColumnSeriesWrapper = Nothing
        If series Is Nothing Then Return Nothing
        wrapper = ColumnSeriesList.FirstOrDefault(Function(wr) wr.MyDK.sName = series.Tag)
        If wrapper Is Nothing OrElse wrapper.ValueColl Is Nothing Then Return Nothing
        'get nearest index, only where no Double.NaN exists
        Dim candidateCatIndex As Integer = (From compareIndex As Integer In (From a As Integer In Enumerable.Range(0, wrapper.ValueColl.Count)
                             Where Not Double.IsNaN(wrapper.ValueColl.ElementAt(a).Y))
                                            Select compareIndex).Aggregate(Function(a, b) IIf(Math.Abs(a - X) < Math.Abs(b - X), a, b))

        Return candidateCatIndex
    End Function

    ''' <summary>
    ''' Set Legend to correct CurrValue (used to show it in legend)
    ''' </summary>
    ''' <param name="series"></param>
    ''' <param name="dataPoint"></param>
    Private Sub UpdateLegend(series As OxyPlot.Series.Series, dataPoint As OxyPlot.DataPoint?)
        If dataPoint.HasValue Then
            Try

                Dim legendEntry As CustomLegendEntry = LegendItems.FirstOrDefault(Function(item) item.Series Is series)
                If legendEntry IsNot Nothing Then
                    If series.GetType Is GetType(OxyPlot.Series.LineSeries) Then
                        legendEntry.CurrDate = DateTimeAxis.ToDateTime(dataPoint.Value.X)
                    ElseIf series.GetType Is GetType(OxyPlot.Series.ColumnSeries) Then
                        ' A column's X is only its category index, so the legend time for bars is
                        ' read back from the category label.
                        legendEntry.CurrDate = GetCategoryAxisDateTime(CType(dataPoint.Value.X, Integer))
                    End If
                    legendEntry.CurrValue = dataPoint.Value.Y
                End If

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Turns a category index back into the time of its label: the dash of the dd.MM.yy - HH:mm:ss
    ''' format is removed and the rest is parsed with the current culture. It returns Nothing
    ''' (DateTime.MinValue) for an index past the labels, no labels, a non-category axis, or a parse
    ''' error.
    ''' </summary>
    Private Function GetCategoryAxisDateTime(index As Integer) As DateTime
        Try
            Dim currXAxis As Axis = GetCurrentXAxis()
            If currXAxis.GetType Is GetType(CategoryAxis) Then
                Dim catAxis As CategoryAxis = CType(currXAxis, CategoryAxis)
                Dim itemSource As List(Of String) = CType(catAxis.ItemsSource, List(Of String))
                If itemSource Is Nothing OrElse Not itemSource.Any OrElse index >= itemSource.Count Then Return Nothing
                Dim strDate As String = itemSource.ElementAt(index).Replace("-", "")
                Return Date.Parse(strDate)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' True for Nothing, a missing source, an empty source, a type other than line or column, or an
    ''' error. SetHighlights relies on this check before any nearest-point search.
    ''' </summary>
    Private Function IsSeriesNullOrEmpty(series As OxyPlot.Series.Series) As Boolean
        Try
            If series Is Nothing Then Return True
            If series.GetType Is GetType(OxyPlot.Series.LineSeries) Then
                Dim itemSource As ConcurrentQueue(Of OxyPlot.DataPoint) = CType(CType(series, OxyPlot.Series.LineSeries).ItemsSource, ConcurrentQueue(Of OxyPlot.DataPoint))
                If itemSource Is Nothing Then Return True
                Return itemSource.IsEmpty
            ElseIf series.GetType Is GetType(OxyPlot.Series.ColumnSeries) Then
                Dim itemSource As IEnumerable(Of OxyPlot.Series.ColumnItem) = CType(CType(series, OxyPlot.Series.ColumnSeries).ItemsSource, IEnumerable(Of OxyPlot.Series.ColumnItem))
                If itemSource Is Nothing Then Return True
                Return Not itemSource.Any
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Converts a data point to pixels using the series' own axes. Other series types give Nothing.
    ''' </summary>
    Private Function TransformDataPointToScreenPoint(series As OxyPlot.Series.Series, point As OxyPlot.DataPoint) As OxyPlot.ScreenPoint?
        If series.GetType Is GetType(OxyPlot.Series.LineSeries) Then
            Dim lineSeries As OxyPlot.Series.LineSeries = CType(series, OxyPlot.Series.LineSeries)
            Return lineSeries.Transform(point)
        ElseIf series.GetType Is GetType(OxyPlot.Series.ColumnSeries) Then
            Dim columnSeries As OxyPlot.Series.ColumnSeries = CType(series, OxyPlot.Series.ColumnSeries)
            Return columnSeries.Transform(point)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts any text that the WPF BrushConverter turns into a solid colour, such as a colour
    ''' name or #AARRGGBB, and copies its ARGB into an OxyColor. On failure it logs and returns the
    ''' default OxyColor.
    ''' </summary>
    Private Function ParseToOxyColor(ByVal value As String) As OxyColor
        Try
            Dim wpfColor = TryCast(New BrushConverter().ConvertFromInvariantString(value), SolidColorBrush).Color
            Return OxyColor.FromArgb(wpfColor.A, wpfColor.R, wpfColor.G, wpfColor.B)
        Catch ex As Exception
            Logging.LogError(New Exception(String.Format(SiMon_Languages.Resources.converting_error_not_valid_value, value)))
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Parses like ParseToOxyColor. With alpha given, it returns a new brush that has that alpha
    ''' and the parsed RGB. If the conversion throws, Transparent is returned.
    ''' </summary>
    Private Function ParseToBrush(ByVal value As String, Optional alpha As Byte? = Nothing) As SolidColorBrush
        Dim brush As SolidColorBrush = Brushes.Transparent
        Try
            brush = TryCast(New BrushConverter().ConvertFromInvariantString(value), SolidColorBrush)
            If alpha.HasValue Then
                Dim alphaBrush As New SolidColorBrush(New Color With {.A = alpha.Value, .B = brush.Color.B, .G = brush.Color.G, .R = brush.Color.R})
                Return alphaBrush
            End If
        Catch ex As Exception
            Logging.LogError(New Exception(String.Format(SiMon_Languages.Resources.converting_error_not_valid_value, value)))
        End Try
        Return brush
    End Function

    Private Function InverseTransform(pos As ScreenPoint) As DataPoint
        Return Axis.InverseTransform(pos, GetCurrentXAxis, GetCurrentYAxis)
    End Function

    ''' <summary>
    ''' The X axis is the first axis at the bottom and the Y axis the first at the left. Both are
    ''' Nothing before Init_Axes has run.
    ''' </summary>
    Private Function GetCurrentXAxis() As Axis
        Return MyModel.Axes.FirstOrDefault(Function(axis) axis.Position = AxisPosition.Bottom)
    End Function

    Private Function GetCurrentYAxis() As Axis
        Return MyModel.Axes.FirstOrDefault(Function(axis) axis.Position = AxisPosition.Left)
    End Function


#Region "Data handling"

    ''' <summary>
    ''' Sends one websocket request for a data key and range, and registers a callback handler under
    ''' its ID in the shared callback cache. Info joins the key name and the FillDataOnlyOnChange
    ''' text with '|', and CallBackReturn splits them again, so a key name must not contain '|'. The
    ''' answer arrives as a PropertyChanged event on the handler.
    ''' </summary>
    Private Sub RequestDiagramData(seriesDK As String, usedVonDate As DateTime, usedBisDate As DateTime)
        Try
            Dim myCBCH As clsCallBackHandler = New clsCallBackHandler With {.Info = seriesDK & "|" & FillDataOnlyOnChange,
                                                                         .UsedVonDate = usedVonDate,
                                                                         .UsedBisDate = usedBisDate}
            CacheInstance.CachedCallBacks.TryAdd(myCBCH.CallBackID, myCBCH)
            AddHandler myCBCH.PropertyChanged, AddressOf CallBackReturn
            Dim myWSSender As IViewerWebsocketSender = CacheInstance.WebsocketSender
            If myWSSender Is Nothing Then
                Logging.LogInfo("Websocket sender was null")
                Exit Sub
            End If
            Dim vonDateString As String = usedVonDate.ToWebsocketString
            Dim bisDateString As String = usedBisDate.ToWebsocketString
            ' The request payload is key|from|to, with both times in the websocket string format.
            Dim requestString As String = seriesDK & "|" & vonDateString & "|" & bisDateString
            myWSSender.SendWebsocketRequest(clsCacheBase.WebsocketMessageType.GetValue, requestString, myCBCH.CallBackID, "value")
            Dim infoText As String = String.Format(SiMon_Languages.Resources.request_to_dk_for_timeperiod, seriesDK, vonDateString, bisDateString, myCBCH.CallBackID)
            If AppSettings._DebuggerVersion Then Logging.LogInfo(infoText)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles the answer to a request. It reacts only to ReturnValue, then detaches itself and
    ''' drops the handler from the cache, so each answer is processed once. It recovers the key name
    ''' and fill text from Info and passes the values on. An empty answer is still passed on, so
    ''' fill mode can draw the last known value across the range.
    ''' </summary>
    Private Sub CallBackReturn(sender As Object, e As PropertyChangedEventArgs)
        Try
            If Not e.PropertyName.Equals("ReturnValue") Then Exit Sub
            Dim myCBCH As clsCallBackHandler = CType(sender, clsCallBackHandler)
            RemoveHandler myCBCH.PropertyChanged, AddressOf CallBackReturn
            Dim nothingCBCH As clsCallBackHandler = Nothing
            CacheInstance.CachedCallBacks.TryRemove(myCBCH.CallBackID, nothingCBCH)
            Dim infoString As String = myCBCH.Info
            If String.IsNullOrWhiteSpace(infoString) Then Exit Sub
            Dim seriesDK_sName As String = ""
            Dim fillDataOnlyOnChangeSelection As String = ""
            If infoString.Contains("|") Then
                Dim infoStringArr() As String = infoString.Split("|")
                seriesDK_sName = infoStringArr(0)
                fillDataOnlyOnChangeSelection = infoStringArr(1)
            Else
                seriesDK_sName = infoString
            End If
            Dim infoText As String = String.Format(SiMon_Languages.Resources.received_answer_for_request, seriesDK_sName, myCBCH.CallBackID)
            If AppSettings._DebuggerVersion Then Logging.LogInfo(infoText)

            Dim myReturnValue As ConcurrentQueue(Of clsValueDate) = myCBCH.ReturnValue
            If myReturnValue Is Nothing OrElse myReturnValue.IsEmpty Then
                Dim infoText2 As String = String.Format(SiMon_Languages.Resources.answer_for_request_of_dk, seriesDK_sName)
                If AppSettings._DebuggerVersion Then Logging.LogInfo(infoText2)
            End If

            UpdateDiagramValues(seriesDK_sName, myReturnValue, myCBCH.UsedVonDate, myCBCH.UsedBisDate, fillDataOnlyOnChangeSelection)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Update the diagram values for line and column series
    ''' </summary>
    Private Sub UpdateDiagramValues(seriesDK As String, values As ConcurrentQueue(Of clsValueDate), usedVonDate As Date, usedBisDate As Date, fillDataOnlyOnChangeSelection As String)
        Try
            ' Each answer replaces the series' whole data, and the points are sorted by time
            ' first.
            Dim itemSource As ConcurrentQueue(Of OxyPlot.DataPoint) = ToDataPointQueue(values)
            Dim currSeries As OxyPlot.Series.Series = MyModel.Series.FirstOrDefault(Function(s) s.Tag.ToString.Equals(seriesDK))
            If currSeries Is Nothing Then Exit Sub
            If currSeries.GetType Is GetType(OxyPlot.Series.LineSeries) Then
                Dim lineSeries As OxyPlot.Series.LineSeries = CType(currSeries, OxyPlot.Series.LineSeries)
                Dim min As Double = DateTimeAxis.ToDouble(usedVonDate)
                Dim max As Double = DateTimeAxis.ToDouble(usedBisDate)
                ' Also sets the axis view to min..max, and may replace itemSource with a new,
                ' filled queue through its ByRef parameter.
                PrepareDiagramValues(itemSource, min, max, seriesDK, fillDataOnlyOnChangeSelection)
                lineSeries.ItemsSource = itemSource

                ' The absolute limits follow the requested range, so zoom and scroll stay within
                ' it.
                SetAbsoluteMinAndMax(min, max)
                MyModel.InvalidatePlot(updateData:=True)
            ElseIf currSeries.GetType Is GetType(OxyPlot.Series.ColumnSeries) Then
                Dim columnSeries As OxyPlot.Series.ColumnSeries = CType(currSeries, OxyPlot.Series.ColumnSeries)
                Dim listValues As List(Of clsValueDate) = values.ToList
                ' Uses the flag read in Loaded, not the text carried in the answer.
                PrepareColumnSeries(listValues, seriesDK, fillDataOnlyOnChangeBool)

                ' Raw points, including NaN gap entries, are kept on the wrapper.
                ' UpdateColumnChartValues builds the shared categories from the points of all
                ' wrappers.
                Dim wValueColl As List(Of DataPoint) = listValues.Select(Function(x) New DataPoint(DateTimeAxis.ToDouble(x.Datum), x.WertNumeric)).ToList
                Dim CurrWrapper = ColumnSeriesList.FirstOrDefault(Function(x) x.MyDK.sName.Equals(columnSeries.Tag))
                If CurrWrapper Is Nothing Then
                    Logging.LogInfo(String.Format(SiMon_Languages.Resources.wrapper_object_to_datakonfig_not_found, columnSeries.Tag))
                    Exit Sub
                End If

                CurrWrapper.ValueColl = wValueColl

                Dim itemSourceC = ToColumnItemList(listValues)
                ' Items carry category index -1, so OxyPlot places them by list position.
                ' UpdateColumnChartValues replaces them at once with items aligned to the shared
                ' categories.
                columnSeries.ItemsSource = itemSourceC
                UpdateColumnChartValues()
                MyModel.InvalidatePlot(updateData:=True)
                CalculateMajorStep()
            End If
            SetZoombarLeftMargin()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the bar chart's shared categories from the points of all wrappers and gives every
    ''' series one column item per category. Example: series A at times t1 and t2, and B at t2 and
    ''' t3, give categories t1, t2 and t3; A's item 2 and B's item 0 come from a default point.
    ''' Labels are the times in dateTimeFormat, and AbsoluteMaximum is the last category index.
    ''' </summary>
    Private Sub UpdateColumnChartValues()
        Try
            Dim catList As List(Of Double) = CreateColumnChartCategories.ToList

            If catList Is Nothing OrElse Not catList.Any Then Exit Sub

            Dim itemSourceC As List(Of String) = catList.Select(Function(elem) DateTimeAxis.ToDateTime(elem).ToString(dateTimeFormat)).ToList
            Dim currXAxis As CategoryAxis = GetCurrentXAxis()
            currXAxis.ItemsSource = itemSourceC
            currXAxis.AbsoluteMaximum = itemSourceC.Count - 1

            For Each wr In ColumnSeriesList
                Dim newValueColl As New List(Of ColumnItem)
                Dim currValueColl As List(Of DataPoint) = wr.ValueColl
                If currValueColl Is Nothing Then currValueColl = New List(Of DataPoint)
                For catIndex As Integer = 0 To catList.Count - 1
                    Dim currDateValue As Double = catList(catIndex)
                    Dim currDateString As String = itemSourceC(catIndex)
                    Dim currDP As DataPoint = Nothing
                    ' Exact match on the X double. A category without a point keeps the Y of the
                    ' default DataPoint.
                    For Each coll In currValueColl
                        If coll.X = currDateValue Then
                            currDP = coll
                            Exit For
                        End If
                    Next
                    newValueColl.Add(New ColumnItem(currDP.Y, catIndex))
                Next
                wr.Series.ItemsSource = newValueColl
                wr.CurrValueColl = newValueColl
            Next
            CalculateMajorStep()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Distinct X values from the points of all wrappers, in ascending order. Wrappers without
    ''' points are skipped, and an empty sequence is returned on error.
    ''' </summary>
    Private Function CreateColumnChartCategories() As IEnumerable(Of Double)
        Try
            Dim wrColl As New List(Of IEnumerable(Of DataPoint))
            For Each wr In ColumnSeriesList
                If wr.ValueColl IsNot Nothing Then wrColl.Add(wr.ValueColl)
            Next
            Return wrColl.SelectMany(Function(dpColl) dpColl).GroupBy(Function(item) item.X).Select(Function(x) x.Key).OrderBy(Function(x) x)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Enumerable.Empty(Of Double)
    End Function


    Private Sub CalculateMajorStep()
        Try
            If GetCurrentXAxis Is Nothing Then Exit Sub
            If GetCurrentXAxis.GetType IsNot GetType(CategoryAxis) Then Exit Sub
            Dim currAxis As CategoryAxis = GetCurrentXAxis()
            ' Counts the visible categories, rounded outward. Example: visible -0.5..23.5
            ' gives 24 - (-1) = 25, and with 5 labels the step is 5. A chart narrower than 120 px,
            ' or not yet rendered, still gets one label.
            Dim visibleCatCount As Double = Math.Ceiling(currAxis.ActualMaximum) - Math.Floor(currAxis.ActualMinimum)
            Dim calculatedMajorStep As Double = visibleCatCount / Math.Max(1, barChartLabelAmount)

            If calculatedMajorStep < 1 Then calculatedMajorStep = 1
            currAxis.MajorStep = calculatedMajorStep
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares a line series' points for display: it sets the time axis' view to min..max and
    ''' sorts the points. Hold points are added only when the fill text is "1" and the data key is
    ''' configured with onlyOnChange 1. The values parameter is ByRef and may be replaced by a new
    ''' queue.
    ''' </summary>
    Private Sub PrepareDiagramValues(ByRef values As ConcurrentQueue(Of OxyPlot.DataPoint), ByRef min As Double, ByRef max As Double, dk_sName As String, fillOnlyOnChange As String)
        Dim currAxis As DateTimeAxis = CType(MyModel.Axes.Where(Function(x) x.Position = AxisPosition.Bottom).First, DateTimeAxis)
        currAxis.Minimum = min
        currAxis.Maximum = max
        ' Hold lines end at the current time or at max, whichever is earlier.
        Dim maxNowActive As Double = DateTimeAxis.ToDouble(Date.Now)
        If maxNowActive > max Then maxNowActive = max
        If (values IsNot Nothing AndAlso values.Count > 0) Then
            values = New ConcurrentQueue(Of OxyPlot.DataPoint)(values.OrderBy(Function(x) x.X))
            Dim valueMax As Double = values.Max(Function(x) x.X)
            If Not String.IsNullOrEmpty(fillOnlyOnChange) AndAlso fillOnlyOnChange = "1" Then
                Dim dk As clsDataKonfig = Nothing
                If CacheInstance.NewDKCacheDictionary.TryGetValue(dk_sName, dk) AndAlso dk.onlyOnChange = 1 Then
                    Dim currMinDist As TimeSpan = GetMinDistance(dk.timePeriod)
                    ' Walks the original points from last to first. Added points go to the end of
                    ' the queue, beyond the indices visited, and the queue is sorted again
                    ' afterwards. Example: with a minimum distance of 1 h and points 08:00 = 5 and
                    ' 12:00 = 7, the 4 h gap adds (11:00, 5), so the line stays at 5 until 11:00
                    ' and then moves to 7.
                    For i As Integer = values.Count - 1 To 1 Step -1
                        'Value change is notable
                        If DateTimeAxis.ToDateTime(values(i).X) - DateTimeAxis.ToDateTime(values(i - 1).X) > currMinDist Then
                            'insert last value at time of new Date before -> to show hold of old value up to last visible point
                            Dim newDateDouble As Double = DateTimeAxis.ToDouble(DateTimeAxis.ToDateTime(values(i).X) - currMinDist)
                            Dim oldValue As Double = values(i - 1).Y
                            InsertIntoQueue(New OxyPlot.DataPoint(newDateDouble, oldValue), values)
                        End If
                    Next

                    ' When the newest point is older than the end, a point with the key's last
                    ' known value is added at the end, extending the line to it.
                    If valueMax < maxNowActive Then
                        Dim newestValue As Double = CDbl(dk.LastValue)
                        InsertIntoQueue(New OxyPlot.DataPoint(maxNowActive, newestValue), values)
                    End If
                    values = New ConcurrentQueue(Of OxyPlot.DataPoint)(values.OrderBy(Function(x) x.X))
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        Else
            ' With no points in the range, fill mode draws the last known value flat from min to
            ' the end.
            If Not String.IsNullOrEmpty(fillOnlyOnChange) AndAlso fillOnlyOnChange = "1" Then
                Dim dk As clsDataKonfig = Nothing
                If CacheInstance.NewDKCacheDictionary.TryGetValue(dk_sName, dk) AndAlso dk.onlyOnChange = 1 Then
                    InsertIntoQueue(New OxyPlot.DataPoint(min, CDbl(dk.LastValue)), values)
                    InsertIntoQueue(New OxyPlot.DataPoint(maxNowActive, CDbl(dk.LastValue)), values)
                End If
            End If
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' For bar charts in fill mode, with a key configured with onlyOnChange 1, inserts NaN entries
    ''' at every minimum distance inside each gap, so each interval gets its own empty category.
    ''' Example: values at 10:00 and 10:03 with a distance of 1 min add NaN at 10:01 and 10:02. A
    ''' zero distance stops the filling. values is ByRef and is replaced by the merged list, ordered
    ''' and made distinct by ValueDateComparer.
    ''' </summary>
    Private Sub PrepareColumnSeries(ByRef values As List(Of clsValueDate), dk_sName As String, fillOnlyOnChange As Boolean)
        Try
            If String.IsNullOrWhiteSpace(fillOnlyOnChange) OrElse Not fillOnlyOnChange Then Exit Sub
            Dim dk As clsDataKonfig = Nothing
            If Not CacheInstance.NewDKCacheDictionary.TryGetValue(dk_sName, dk) OrElse dk.onlyOnChange <> 1 Then Exit Sub

            'fill the gaps between two values with NaN entries at every minimal distance

            Dim tmpValueList As New List(Of clsValueDate)
            For i As Integer = 0 To values.Count - 2
                Dim currentValueDate As clsValueDate = values.ElementAt(i)
                Dim nextValueDate As clsValueDate = values.ElementAt(i + 1)
                Dim minDistance As TimeSpan = GetMinDistance(dk.timePeriod)
                If minDistance <= TimeSpan.Zero Then Exit For
                Dim tmpDistance As TimeSpan = minDistance
                While nextValueDate.Datum > (currentValueDate.Datum + tmpDistance)
                    Dim newDateTime As DateTime = currentValueDate.Datum + tmpDistance
                    tmpValueList.Add(New clsValueDate With {.WertNumeric = Double.NaN, .Datum = newDateTime})
                    tmpDistance += minDistance
                End While
            Next
            Dim combinedList As SortedSet(Of clsValueDate) = New SortedSet(Of clsValueDate)(values, New ValueDateComparer)
            For Each item In tmpValueList
                combinedList.Add(item)
            Next
            values = combinedList.ToList

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a data key's timePeriod code to the hold or gap distance: 0 and 7 give 1 s, 6 gives 1
    ''' min, 2 gives 1 h, 3 gives 1 day, 4 gives 30 days and 5 gives 365 days. 1 gives TimeSpan.Zero
    ''' because its Case is empty, and any other code gives 1 ms.
    ''' </summary>
    Private Function GetMinDistance(selection As Integer) As TimeSpan
        Dim mindistance As TimeSpan = Nothing
        Select Case selection
            Case 0
                mindistance = New TimeSpan(0, 0, 1)
            Case 2
                mindistance = New TimeSpan(0, 1, 0, 0)
            Case 3
                mindistance = New TimeSpan(1, 0, 0, 0)
            Case 4
                mindistance = New TimeSpan(30, 0, 0, 0, 0)
            Case 5
                mindistance = New TimeSpan(365, 0, 0, 0, 0)
            Case 6
                mindistance = New TimeSpan(0, 0, 1, 0, 0)
            Case 7
                mindistance = New TimeSpan(0, 0, 1)
            Case 1
            Case Else
                mindistance = New TimeSpan(0, 0, 0, 0, 1)
        End Select
        Return mindistance
    End Function
    ''' <summary>
    ''' Helper function to convert a ConcurrentQueue(Of clsValueDate) to ConcurrentQueue(Of OxyPlot.DataPoint)
    ''' </summary>
    ''' <param name="myQ"></param>
    ''' <returns></returns>
    Private Function ToDataPointQueue(myQ As ConcurrentQueue(Of clsValueDate)) As ConcurrentQueue(Of OxyPlot.DataPoint)
        ' X is the time as an OxyPlot double, and Y is the numeric value. The result is sorted by
        ' X.
        Return New ConcurrentQueue(Of OxyPlot.DataPoint)(myQ.Select(Function(value) New OxyPlot.DataPoint(DateTimeAxis.ToDouble(value.Datum), value.WertNumeric)).OrderBy(Function(elem) elem.X))
    End Function
    ''' <summary>
    ''' Helper function to convert a ConcurrentQueue(Of clsValueDate) to List(Of OxyPlot.DataPoint)
    ''' </summary>
    ''' <param name="myQ"></param>
    ''' <returns></returns>
    Private Function ToDataPointList(myQ As ConcurrentQueue(Of clsValueDate)) As List(Of OxyPlot.DataPoint)
        Return New List(Of OxyPlot.DataPoint)(myQ.Select(Function(value) New OxyPlot.DataPoint(DateTimeAxis.ToDouble(value.Datum), value.WertNumeric)).OrderBy(Function(elem) elem.X))
    End Function
    Private Function ToColumnItemQueue(myQ As ConcurrentQueue(Of clsValueDate)) As ConcurrentQueue(Of OxyPlot.Series.ColumnItem)
        Return New ConcurrentQueue(Of ColumnItem)(myQ.OrderBy(Function(elem) elem.Datum).Select(Function(value) New ColumnItem(value.WertNumeric, -1)))
    End Function
    Private Function ToColumnItemList(myQ As List(Of clsValueDate)) As List(Of OxyPlot.Series.ColumnItem)
        Return New List(Of ColumnItem)(myQ.OrderBy(Function(elem) elem.Datum).Select(Function(value) New ColumnItem(value.WertNumeric, -1)))
    End Function

    ''' <summary>
    ''' Enqueues under SyncHandle. The item is cast to the queue's element type, so an item of
    ''' another type throws.
    ''' </summary>
    Public Sub InsertIntoQueue(item As Object, ByRef myQ As ConcurrentQueue(Of clsValueDate))
        SyncLock SyncHandle
            myQ.Enqueue(CType(item, clsValueDate))
        End SyncLock
    End Sub
    Public Sub InsertIntoQueue(item As Object, ByRef myQ As ConcurrentQueue(Of OxyPlot.DataPoint))
        SyncLock SyncHandle
            myQ.Enqueue(CType(item, OxyPlot.DataPoint))
        End SyncLock
    End Sub
    Public Sub RemoveFromQueue(count As Integer, ByRef myQ As ConcurrentQueue(Of clsValueDate))
        SyncLock SyncHandle
            For i As Integer = 0 To count
                myQ.TryDequeue(myQ.ElementAtOrDefault(0))
            Next
        End SyncLock
    End Sub
    Public Sub RemoveFromQueue(count As Integer, ByRef myQ As ConcurrentQueue(Of OxyPlot.DataPoint))
        SyncLock SyncHandle
            For i As Integer = 0 To count
                myQ.TryDequeue(myQ.ElementAtOrDefault(0))
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The current time is passed as the reference, so the same text can give different dates on
    ''' different calls.
    ''' </summary>
    Public Function ConvStringToDate(val As String, dateType As DiagramFromTo) As Date
        Return DiagramFromToParser.ParseFromToValue(val, dateType, Date.Now)
    End Function

#End Region

#End Region
#Region "Binding Dependency properties"
#Region "TargetSchemas"
    Private m_TargetSchemas As String
    ''' <summary>
    ''' '|'-separated data key names, one series each. The value is read only in Loaded and its
    ''' change callback is empty, so a change takes effect on the next Loaded.
    ''' </summary>
    Property TargetSchemas As String
        Get
            Return GetValue(TargetSchemasProperty)
        End Get
        Set(value As String)
            SetValue(TargetSchemasProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TargetSchemasProperty As DependencyProperty =
DependencyProperty.Register("TargetSchemas", GetType(String), GetType(simonDiagramm),
New FrameworkPropertyMetadata("",
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf TargetSchemasChanged)))

    Private Shared Sub TargetSchemasChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region
#Region "TargetColors"
    Private m_TargetColors As String
    ''' <summary>
    ''' '|'-separated colours, paired by position with TargetSchemas. Any text the WPF
    ''' BrushConverter accepts will do.
    ''' </summary>
    Property TargetColors As String
        Get
            Return GetValue(TargetColorsProperty)
        End Get
        Set(value As String)
            SetValue(TargetColorsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TargetColorsProperty As DependencyProperty =
DependencyProperty.Register("TargetColors", GetType(String), GetType(simonDiagramm),
New FrameworkPropertyMetadata("",
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf TargetColorsChanged)))

    Private Shared Sub TargetColorsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#Region "RefreshTimer"
    Private m_RefreshTimer As String
    ''' <summary>
    ''' Auto refresh interval in seconds, as text. Empty or "0" turns auto refresh off. It is read
    ''' in Loaded.
    ''' </summary>
    Public Property RefreshTimer As String
        Get
            Return GetValue(RefreshTimerProperty)
        End Get
        Set(value As String)
            SetValue(RefreshTimerProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RefreshTimerProperty As DependencyProperty =
DependencyProperty.Register("RefreshTimer", GetType(String), GetType(simonDiagramm),
New FrameworkPropertyMetadata("",
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf RefreshTimerChanged)))

    Private Shared Sub RefreshTimerChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#Region "MaxDataCount"
    Private m_MaxDataCount As String
    Public Property MaxDataCount As String
        Get
            Return GetValue(MaxDataCountProperty)
        End Get
        Set(value As String)
            SetValue(MaxDataCountProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxDataCountProperty As DependencyProperty =
        DependencyProperty.Register("MaxDataCount", GetType(String), GetType(simonDiagramm),
        New FrameworkPropertyMetadata("",
        FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf MaxDataCountChanged)))

    Private Shared Sub MaxDataCountChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#Region "FillDataOnlyOnChange"
    ''' <summary>
    ''' "1" turns on hold and gap filling for keys configured with onlyOnChange 1. The text is sent
    ''' with each request and returned with its answer.
    ''' </summary>
    Public Property FillDataOnlyOnChange As String
        Get
            Return GetValue(FillDataOnlyOnChangeProperty)
        End Get
        Set(value As String)
            SetValue(FillDataOnlyOnChangeProperty, value)
        End Set
    End Property

    Private m_FillDataOnlyOnChangeProperty As String = "0"

    Public Shared ReadOnly FillDataOnlyOnChangeProperty As DependencyProperty =
        DependencyProperty.Register("FillDataOnlyOnChange", GetType(String), GetType(simonDiagramm),
        New FrameworkPropertyMetadata("",
        FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf FillDataOnlyOnChangeChanged)))

    Private Shared Sub FillDataOnlyOnChangeChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#Region "LineThickness"

    Private m_LineThickness As Double
    ''' <summary>
    ''' Stroke width of line series, default 1, applied when a series is created.
    ''' </summary>
    Public Property LineThickness As Double
        Get
            Return GetValue(LineThicknessProperty)
        End Get
        Set(value As Double)
            SetValue(LineThicknessProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LineThicknessProperty As DependencyProperty =
        DependencyProperty.Register("LineThickness", GetType(Double), GetType(simonDiagramm),
        New FrameworkPropertyMetadata(1.0,
        FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf LineThicknessChanged)))

    Private Shared Sub LineThicknessChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#Region "Von"
    Private m_Von As String
    ''' <summary>
    ''' Start of the range as text for DiagramFromToParser. It is read again in Loaded, on each tick
    ''' and in ResetAll.
    ''' </summary>
    Public Property Von As String
        Get
            Return GetValue(VonProperty)
        End Get
        Set(value As String)
            SetValue(VonProperty, value)
        End Set
    End Property

    Public Shared ReadOnly VonProperty As DependencyProperty =
DependencyProperty.Register("Von", GetType(String), GetType(simonDiagramm),
New FrameworkPropertyMetadata("",
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf VonChanged)))

    Public Shared Sub VonChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region
#Region "Bis"
    Private m_Bis As String
    ''' <summary>
    ''' End of the range as text. It is read at the same points as Von.
    ''' </summary>
    Public Property Bis As String
        Get
            Return GetValue(BisProperty)
        End Get

        Set(value As String)
            SetValue(BisProperty, value)
        End Set
    End Property
    Public Shared ReadOnly BisProperty As DependencyProperty =
DependencyProperty.Register("Bis", GetType(String), GetType(simonDiagramm),
New FrameworkPropertyMetadata("",
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf BisChanged)))

    Private Shared Sub BisChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region


#Region "FontColor"
    Private m_FontColor As String
    ''' <summary>
    ''' Colour of the axis, model and legend text. Loaded replaces an empty value with Black.
    ''' </summary>
    Public Property FontColor As String
        Get
            Return GetValue(FontColorProperty)
        End Get

        Set(value As String)
            SetValue(FontColorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly FontColorProperty As DependencyProperty =
    DependencyProperty.Register("FontColor", GetType(String), GetType(simonDiagramm),
    New FrameworkPropertyMetadata("Black",
    FrameworkPropertyMetadataOptions.AffectsRender,
    New PropertyChangedCallback(AddressOf FontColorChanged)))

    Private Shared Sub FontColorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "AxisBorderColor"
    Private m_AxisBorderColor As String
    ''' <summary>
    ''' Colour of the plot area border, applied in Loaded.
    ''' </summary>
    Public Property AxisBorderColor As String
        Get
            Return GetValue(AxisBorderColorProperty)
        End Get

        Set(value As String)
            SetValue(AxisBorderColorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly AxisBorderColorProperty As DependencyProperty =
    DependencyProperty.Register("AxisBorderColor", GetType(String), GetType(simonDiagramm),
    New FrameworkPropertyMetadata("Black",
    FrameworkPropertyMetadataOptions.AffectsRender,
    New PropertyChangedCallback(AddressOf AxisBorderColorChanged)))

    Private Shared Sub AxisBorderColorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "ChartTyp"
    Private m_ChartType As String
    ''' <summary>
    ''' "Line" or "Bar", exact case, selects the axes and the series type. Other values create
    ''' neither.
    ''' </summary>
    Public Property ChartType As String
        Get
            Return GetValue(ChartTypeProperty)
        End Get

        Set(value As String)
            SetValue(ChartTypeProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ChartTypeProperty As DependencyProperty =
        DependencyProperty.Register("ChartType", GetType(String), GetType(simonDiagramm),
        New FrameworkPropertyMetadata("Line",
        FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf ChartTypeChanged)))

    Private Shared Sub ChartTypeChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "ShowLeg"
    Private m_ShowLegVis As Visibility
    ''' <summary>
    ''' Visible creates legend entries and sets the legend width. Any other value creates no
    ''' entries.
    ''' </summary>
    Public Property ShowLegVis As Visibility
        Get
            Return GetValue(ShowLegVisProperty)
        End Get

        Set(value As Visibility)
            SetValue(ShowLegVisProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowLegVisProperty As DependencyProperty =
DependencyProperty.Register("ShowLegVis", GetType(Visibility), GetType(simonDiagramm),
New FrameworkPropertyMetadata(Visibility.Visible,
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf ShowLegVisChanged)))

    Private Shared Sub ShowLegVisChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "LegendWidth"

    Private m_LegendWidth As Double
    ''' <summary>
    ''' Width of the legend grid, default 120, applied in Loaded when the legend is shown.
    ''' </summary>
    Public Property LegendWidth As Double
        Get
            Return GetValue(LegendWidthProperty)
        End Get

        Set(value As Double)
            SetValue(LegendWidthProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LegendWidthProperty As DependencyProperty =
DependencyProperty.Register("LegendWidth", GetType(Double), GetType(simonDiagramm),
New FrameworkPropertyMetadata(120.0,
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf LegendWidthChanged)))

    Private Shared Sub LegendWidthChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#Region "ShowDateSelection"
    Private m_ShowDateSelectionVis As Visibility
    Public Property ShowDateSelectionVis As Visibility
        Get
            Return GetValue(ShowDateSelectionVisProperty)
        End Get

        Set(value As Visibility)
            SetValue(ShowDateSelectionVisProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowDateSelectionVisProperty As DependencyProperty =
DependencyProperty.Register("ShowDateSelectionVis", GetType(Visibility), GetType(simonDiagramm),
New FrameworkPropertyMetadata(Visibility.Collapsed,
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf ShowDateSelectionVisChanged)))

    Private Shared Sub ShowDateSelectionVisChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#Region "ShowXAxisBool"
    Private m_ShowXAxisBool As Boolean
    ''' <summary>
    ''' Shows or hides the axis only. A hidden axis still scales the data.
    ''' </summary>
    Public Property ShowXAxisBool As Boolean
        Get
            Return GetValue(ShowXAxisBoolProperty)
        End Get

        Set(value As Boolean)
            SetValue(ShowXAxisBoolProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowXAxisBoolProperty As DependencyProperty =
DependencyProperty.Register("ShowXAxisBool", GetType(Boolean), GetType(simonDiagramm),
New FrameworkPropertyMetadata(True,
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf ShowXAxisBoolChanged)))

    Private Shared Sub ShowXAxisBoolChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "ShowYAxisBool"
    Private m_ShowYAxisBool As Boolean
    Public Property ShowYAxisBool As Boolean
        Get
            Return GetValue(ShowYAxisBoolProperty)
        End Get

        Set(value As Boolean)
            SetValue(ShowYAxisBoolProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowYAxisBoolProperty As DependencyProperty =
DependencyProperty.Register("ShowYAxisBool", GetType(Boolean), GetType(simonDiagramm),
New FrameworkPropertyMetadata(True,
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf ShowYAxisBoolChanged)))

    Private Shared Sub ShowYAxisBoolChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "ShowLiveChanges"
    Private m_ShowLiveChanges As Boolean
    ''' <summary>
    ''' When True in Loaded, each series listens to its key's ValueChanged event, and the reset zoom
    ''' button is shown.
    ''' </summary>
    Public Property ShowLiveChanges As Boolean
        Get
            Return GetValue(ShowLiveChangesProperty)
        End Get

        Set(value As Boolean)
            SetValue(ShowLiveChangesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowLiveChangesProperty As DependencyProperty =
DependencyProperty.Register("ShowLiveChanges", GetType(Boolean), GetType(simonDiagramm),
New FrameworkPropertyMetadata(False,
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf ShowLiveChangesChanged)))

    Private Shared Sub ShowLiveChangesChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "ZoomBarVis"
    Private m_ZoomBarVis As Visibility
    ''' <summary>
    ''' Visible aligns the zoom bar with the plot area. Any other value is applied to the zoom bar
    ''' grid as its visibility.
    ''' </summary>
    Public Property ZoomBarVis As Visibility
        Get
            Return GetValue(ZoomBarVisProperty)
        End Get

        Set(value As Visibility)
            SetValue(ZoomBarVisProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ZoomBarVisProperty As DependencyProperty =
        DependencyProperty.Register("ZoomBarVis", GetType(Visibility), GetType(simonDiagramm),
        New FrameworkPropertyMetadata(Visibility.Visible,
        FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf ZoomBarVisChanged)))

    Private Shared Sub ZoomBarVisChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "StaticYAxis"
    Private m_StaticYAxis As Boolean
    ''' <summary>
    ''' Fixes the value axis to StaticYAxis_Min..StaticYAxis_Max, or to 0..100 if Min is not below
    ''' Max. It is read in Init_Axes.
    ''' </summary>
    Public Property StaticYAxis As Boolean
        Get
            Return GetValue(StaticYAxisProperty)
        End Get

        Set(value As Boolean)
            SetValue(StaticYAxisProperty, value)
        End Set
    End Property

    Public Shared ReadOnly StaticYAxisProperty As DependencyProperty =
DependencyProperty.Register("StaticYAxis", GetType(Boolean), GetType(simonDiagramm),
New FrameworkPropertyMetadata(False,
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf StaticYAxisChanged)))

    Private Shared Sub StaticYAxisChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#Region "StaticYAxis_MinOnly"
    Private m_StaticYAxis_MinOnly As Boolean
    ''' <summary>
    ''' Fixes only the lower end of the value axis to StaticYAxis_Min, and applies only while
    ''' StaticYAxis is off.
    ''' </summary>
    Public Property StaticYAxis_MinOnly As Boolean
        Get
            Return GetValue(StaticYAxis_MinOnlyProperty)
        End Get

        Set(value As Boolean)
            SetValue(StaticYAxis_MinOnlyProperty, value)
        End Set
    End Property

    Public Shared ReadOnly StaticYAxis_MinOnlyProperty As DependencyProperty =
DependencyProperty.Register("StaticYAxis_MinOnly", GetType(Boolean), GetType(simonDiagramm),
New FrameworkPropertyMetadata(False,
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf StaticYAxis_MinOnlyChanged)))

    Private Shared Sub StaticYAxis_MinOnlyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#Region "StaticYAxis_MaxOnly"
    Private m_StaticYAxis_MaxOnly As Boolean
    ''' <summary>
    ''' Fixes only the upper end of the value axis to StaticYAxis_Max, and applies only while
    ''' StaticYAxis is off.
    ''' </summary>
    Public Property StaticYAxis_MaxOnly As Boolean
        Get
            Return GetValue(StaticYAxis_MaxOnlyProperty)
        End Get

        Set(value As Boolean)
            SetValue(StaticYAxis_MaxOnlyProperty, value)
        End Set
    End Property

    Public Shared ReadOnly StaticYAxis_MaxOnlyProperty As DependencyProperty =
DependencyProperty.Register("StaticYAxis_MaxOnly", GetType(Boolean), GetType(simonDiagramm),
New FrameworkPropertyMetadata(False,
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf StaticYAxis_MaxOnlyChanged)))

    Private Shared Sub StaticYAxis_MaxOnlyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "StaticYAxis_Min"
    Private m_StaticYAxis_Min As Double
    Public Property StaticYAxis_Min As Double
        Get
            Return GetValue(StaticYAxis_MinProperty)
        End Get

        Set(value As Double)
            SetValue(StaticYAxis_MinProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Val returns a Double, so the metadata default matches the registered Double type, which
    ''' dependency property registration requires.
    ''' </summary>
    Public Shared ReadOnly StaticYAxis_MinProperty As DependencyProperty =
DependencyProperty.Register("StaticYAxis_Min", GetType(Double), GetType(simonDiagramm),
New FrameworkPropertyMetadata(Val(0),
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf StaticYAxis_MinChanged)))

    Private Shared Sub StaticYAxis_MinChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#Region "StaticYAxis_Max"
    Private m_StaticYAxis_Max As Double
    Public Property StaticYAxis_Max As Double
        Get
            Return GetValue(StaticYAxis_MaxProperty)
        End Get

        Set(value As Double)
            SetValue(StaticYAxis_MaxProperty, value)
        End Set
    End Property

    Public Shared ReadOnly StaticYAxis_MaxProperty As DependencyProperty =
DependencyProperty.Register("StaticYAxis_Max", GetType(Double), GetType(simonDiagramm),
New FrameworkPropertyMetadata(Val(100),
FrameworkPropertyMetadataOptions.AffectsRender,
New PropertyChangedCallback(AddressOf StaticYAxis_MaxChanged)))

    Private Shared Sub StaticYAxis_MaxChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Ordering runs before VonDate is taken, so the end date is pushed one day past the new start
    ''' if it lies before it.
    ''' </summary>
    Private Sub dtpVon_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Date?))
        Try
            DateValueChanged(True)
            VonDate = dtpVon.SelectedDateTime.Value
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ordering runs before BisDate is taken, so the start date is pulled one day before the new
    ''' end if it lies after it.
    ''' </summary>
    Private Sub dtpBis_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Date?))
        Try
            DateValueChanged(False)
            BisDate = dtpBis.SelectedDateTime.Value
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the picker range ordered: if the start is after the end, the picker that did not just
    ''' change moves to one day beside the other. Example: start set to the 10th while the end is
    ''' the 5th moves the end to the 11th. Equal values are accepted, and a missing value leaves
    ''' both pickers as they are.
    ''' </summary>
    Private Sub DateValueChanged(vonValueChanged As Boolean)
        Try
            If dtpBis Is Nothing OrElse dtpVon Is Nothing Then Exit Sub
            Dim vonValue As Date? = dtpVon.SelectedDateTime
            Dim bisValue As Date? = dtpBis.SelectedDateTime
            If vonValue Is Nothing OrElse bisValue Is Nothing Then Exit Sub
            If vonValue <= bisValue Then Exit Sub
            If vonValueChanged Then
                dtpBis.SelectedDateTime = vonValue.Value.AddDays(1)
            Else
                dtpVon.SelectedDateTime = bisValue.Value.AddDays(-1)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A width change recomputes the label count (one label per 120 px) and the label step. Height
    ''' changes are ignored here. It redraws without reading the data again.
    ''' </summary>
    Public Sub GdMain_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs)
        If e.WidthChanged Then
            barChartLabelAmount = Math.Floor(MyModel.Width / 120)
            CalculateMajorStep()
            MyModel.InvalidatePlot(updateData:=False)
        End If
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub


End Class
