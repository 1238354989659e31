/*
 * Plots the values of the DataKonfigs in DataKonfigs as time series in an OxyPlot model, with one
 * series per DataKonfig keyed by its sName. LoadPlot builds the axes and series and then
 * subscribes to each ValueChanged event. Each change appends a point to that series' list and only
 * sets a flag. A one-second DispatcherTimer redraws when the flag is set, so a burst of changes
 * costs at most one redraw per second. The flag, the redraws and ClearData are serialised by one
 * semaphore, and CleanUp detaches the handlers and empties the lists.
 */
using System.ComponentModel;
using System.Windows.Threading;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using SiMon_Classes;
using ILogger = SiMon_Classes.ILogger;

namespace PelroVan.WPF.ViewModels
{
    /// <summary>
    /// Das ViewModel für den DataKonfig Diagram Dialog
    /// </summary>
    public partial class DataKonfigDiagramViewModel : ObservableObject, ICleanUp
    {
        private readonly clsCacheBase _Cache;
        private readonly ILogger _Logger;
        private readonly OxyColor _TransparentColor = Business.ColorParser.ColorToOxyColor(System.Windows.Media.Colors.Transparent);
        private readonly OxyColor _WhiteColor = Business.ColorParser.ParseStringColorToOxyColor("White");
        private readonly OxyColor _BlackColor = Business.ColorParser.ParseStringColorToOxyColor("Black");
        private readonly DispatcherTimer _DispatcherTimer = new();
        /// <summary>
        /// Maps each DataKonfig sName to the list that its series uses as ItemsSource; points added
        /// here appear only after the next InvalidatePlot(true).
        /// </summary>
        private readonly Dictionary<string, List<DataPoint>> _ItemSources = new();
        /// <summary>
        /// A count of one makes this a mutex around the redraw flag, the redraws and clearing.
        /// </summary>
        private readonly SemaphoreSlim _PlotInvalidationSemaphore = new(1, 1);

        /// <summary>
        /// Die zu verwendenden DataKonfigs
        /// </summary>
        public List<clsDataKonfig> DataKonfigs { get; } = [];
        /// <summary>
        /// Set by value changes and cleared by the timer tick; it lets many changes share a single
        /// redraw.
        /// </summary>
        private volatile bool _PlotNeedsToBeInvalidated;
        [ObservableProperty] private PlotModel _PlotModel;
        [ObservableProperty] private bool _IsTrackingChanges = true;
        private bool _HasBeenLoaded;


        /// <inheritdoc />
        public DataKonfigDiagramViewModel(clsCacheBase cache, ILogger logger)
        {
            _Cache = cache;
            _Logger = logger;

            InitialiseDispatcherTimer(_DispatcherTimer);

            PlotModel = new PlotModel
            {
                IsLegendVisible = true,
                LegendBackground = _WhiteColor,
                LegendTextColor = _BlackColor,
                LegendBorder = _BlackColor,
                TextColor = _WhiteColor,
                Background = _TransparentColor
            };
        }

        /// <summary>
        /// Resuming tracking redraws at once, so points collected while paused show without waiting
        /// for the next tick.
        /// </summary>
        partial void OnIsTrackingChangesChanged(bool value)
        {
            if(value)
            {
                PlotModel.InvalidatePlot(true);
            }
        }

        private void InitialiseDispatcherTimer(DispatcherTimer timer)
        {
            timer.Interval = TimeSpan.FromSeconds(1);
            timer.Tick += DispatcherTimer_Tick;
        }

        private void DispatcherTimer_Tick(object? sender, EventArgs e)
        {
            //Anzahl ändert sich wegen update plots 
            //-> invalidateplot steht unter lock für semaphore -> warten wenn update geschieht
            try
            {
                // The early returns below still reach finally, so the semaphore is released on
                // every path.
                _PlotInvalidationSemaphore.Wait();

                // While tracking is off the flag is left set, so pending changes are not lost.
                if(!IsTrackingChanges) return;
                if(!_PlotNeedsToBeInvalidated) return;

                // Clearing before redrawing inside the lock means a change that arrives afterwards
                // sets the flag again for the next tick.
                _PlotNeedsToBeInvalidated = false;
                PlotModel.InvalidatePlot(true);
            }
            finally
            {
                _PlotInvalidationSemaphore.Release();
            }
        }

        /// <summary>
        /// Lädt den Plot
        /// </summary>
        public void LoadPlot()
        {
            // Without this guard a second call would add duplicate axes and throw on the repeated
            // sName keys. After CleanUp the flag stays set, so LoadPlot does nothing and the
            // handlers stay detached.
            if(_HasBeenLoaded) return;

            InitialiseAxes();

            foreach(var dk in DataKonfigs)
            {
                AddSeries(dk);
            }

            // Handlers are attached only once every series list exists, so UpdateSeries can find
            // its list.
            AddDKValueChangedHandler();

            PlotModel.InvalidatePlot(true);

            // The timer only starts here, so no tick runs before the series exist.
            _DispatcherTimer.Start();

            _HasBeenLoaded = true;
        }

        /// <inheritdoc />
        public void CleanUp()
        {
            // Detaching first stops new points from being appended while the lists are emptied.
            RemoveDKValueChangedHandler();

            _DispatcherTimer.Stop();

            //Daten löschen
            foreach(var (_, dataPoints) in _ItemSources)
            {
                dataPoints.Clear();
                // TrimExcess also releases the lists' capacity, not just their contents.
                dataPoints.TrimExcess();
            }
        }

        [RelayCommand]
        private void ClearData()
        {
            try
            {
                // Holding the lock keeps a timer redraw from running while the lists are emptied.
                _PlotInvalidationSemaphore.Wait();

                foreach(var (_, dataPoints) in _ItemSources)
                {
                    // The lists are emptied, not replaced, so each series keeps the same
                    // ItemsSource and later values continue to be plotted.
                    dataPoints.Clear();
                }

                PlotModel.InvalidatePlot(true);
            }
            finally
            {
                _PlotInvalidationSemaphore.Release();
            }
        }

        private void InitialiseAxes()
        {
            // Only the value axis allows zoom and pan; the time axis below uses its defaults.
            var leftAxis = new LinearAxis
            {
                Position = AxisPosition.Left,
                IsAxisVisible = true,
                IsZoomEnabled = true,
                IsPanEnabled = true,
                AxislineStyle = LineStyle.Solid,
                TextColor = _WhiteColor,
                AxislineColor = _BlackColor,
            };

            var bottomAxis = new DateTimeAxis
            {
                Position = AxisPosition.Bottom,
                IsAxisVisible = true,
                TextColor = _WhiteColor,
                AxislineColor = _BlackColor,
            };

            PlotModel.Axes.Add(leftAxis);
            PlotModel.Axes.Add(bottomAxis);
        }

        private void AddSeries(clsDataKonfig dk)
        {
            // onlyOnChange equal to 1 selects a stair-step series, which holds each value flat
            // until the next point; any other value draws straight lines between points.
            var lineSeries = dk.onlyOnChange is not 1 ? new LineSeries() : new StairStepSeries();

            lineSeries.Title = dk.bez;
            lineSeries.CanTrackerInterpolatePoints = false;
            lineSeries.StrokeThickness = 1;
            lineSeries.IsVisible = true;
            // The color is taken before this series' list is added to _ItemSources, so the first
            // series gets the first palette entry.
            lineSeries.Color = GetSeriesColor();

            // Each series starts with the current last value, so it shows a point before any
            // change arrives.
            var dataPoints = new List<DataPoint> { GetDataPointFromLastValue(dk) };
            // Dictionary.Add throws on a repeated key, so every sName in DataKonfigs must be
            // distinct.
            _ItemSources.Add(dk.sName, dataPoints);
            lineSeries.ItemsSource = dataPoints;

            PlotModel.Series.Add(lineSeries);
        }

        private void AddDKValueChangedHandler()
        {
            foreach(var dk in DataKonfigs)
            {
                dk.ValueChanged += Dk_ValueChanged;
            }
        }

        private void RemoveDKValueChangedHandler()
        {
            foreach(var dk in DataKonfigs)
            {
                dk.ValueChanged -= Dk_ValueChanged;
            }
        }

        private void Dk_ValueChanged(object? sender, PropertyChangedEventArgs e)
        {
            if(sender is not clsDataKonfig dk) return;

            UpdateSeries(dk);
            HighlightDKValueChange();
        }

        private void UpdateSeries(clsDataKonfig dk)
        {
            // Changes from a DataKonfig without a series are ignored.
            if(!_ItemSources.TryGetValue(dk.sName, out var dataPoints)) return;

            dataPoints.Add(GetDataPointFromLastValue(dk));
        }

        private void HighlightDKValueChange()
        {
            try
            {
                _PlotInvalidationSemaphore.Wait();

                // The flag is already set, so a redraw is pending and nothing more is needed.
                if(_PlotNeedsToBeInvalidated) return;

                _PlotNeedsToBeInvalidated = true;
            }
            finally
            {
                _PlotInvalidationSemaphore.Release();
            }
        }

        private static DataPoint GetDataPointFromBeforeLastValue(clsDataKonfig dk)
        {
            var value = double.NaN;

            switch (dk.valuetyp)
            {
                case clsDataKonfig.DataKonfigTyp._nix:
                {
                    break;
                }
                case clsDataKonfig.DataKonfigTyp._Integer:
                {
                    value = dk.get_beforelastvalueint(true, 1);
                    break;
                }
                case clsDataKonfig.DataKonfigTyp._Bool:
                {
                    value = dk.get_beforelastvaluebool(true, 1);
                    break;
                }
                case clsDataKonfig.DataKonfigTyp._Numeric:
                {
                    value = dk.get_beforelastvaluenumeric(true, 1);
                    break;
                }
                case clsDataKonfig.DataKonfigTyp._String:
                case clsDataKonfig.DataKonfigTyp._XAML:
                {
                    var text = dk.get_beforelastvaluetext(true, 1);
                    value = string.IsNullOrWhiteSpace(text) ? 0 : text.Length;
                    break;
                }
                case clsDataKonfig.DataKonfigTyp._DateTime:
                {
                    var timestamp = dk.get_beforelastvaluedatetime(true, 1);
                    value = timestamp.Ticks;
                    break;
                }
            }

            // _nix and unhandled types keep NaN and return an undefined DataPoint, which the
            // series skips, instead of a real value.
            if(double.IsNaN(value)) return DataPoint.Undefined;

            var updatedTime = dk.get_beforelastvalueupdate(true, 1);
            var updatedTimeInOAD = DateTimeAxis.ToDouble(updatedTime);
            return new DataPoint(updatedTimeInOAD, value);
        }

        /// <summary>
        /// Turns the DataKonfig's latest value into a point whose X is its update time and whose Y
        /// depends on valuetyp. Text gives its length, e.g. "abcd" becomes 4 and a blank text
        /// becomes 0. A date gives its Ticks count.
        /// </summary>
        private static DataPoint GetDataPointFromLastValue(clsDataKonfig dk)
        {
            var value = double.NaN;

            switch (dk.valuetyp)
            {
                case clsDataKonfig.DataKonfigTyp._nix:
                {
                    break;
                }
                case clsDataKonfig.DataKonfigTyp._Integer:
                {
                    value = dk.get_lastvalueint(true, 1);
                    break;
                }
                case clsDataKonfig.DataKonfigTyp._Bool:
                {
                    value = dk.get_lastvaluebool(true, 1);
                    break;
                }
                case clsDataKonfig.DataKonfigTyp._Numeric:
                {
                    value = dk.get_lastvaluenumeric(true, 1);
                    break;
                }
                case clsDataKonfig.DataKonfigTyp._String:
                case clsDataKonfig.DataKonfigTyp._XAML:
                {
                    var text = dk.get_lastvaluetext(true, 1);
                    value = string.IsNullOrWhiteSpace(text) ? 0 : text.Length;
                    break;
                }
                case clsDataKonfig.DataKonfigTyp._DateTime:
                {
                    var timestamp = dk.get_lastvaluedatetime(true, 1);
                    value = timestamp.Ticks;
                    break;
                }
            }

            // _nix and types that no case handles keep NaN and yield an undefined point, which the
            // series skips.
            if(double.IsNaN(value)) return DataPoint.Undefined;

            var updatedTime = dk.get_lastvalueupdate(true, 1);
            var updatedTimeInOAD = DateTimeAxis.ToDouble(updatedTime);
            return new DataPoint(updatedTimeInOAD, value);
        }

        private OxyColor GetSeriesColor()
        {
            // The count of existing series picks the palette entry, wrapping around. With ten
            // colors, the eleventh series sees a count of 10, and 10 % 10 = 0 gives the first
            // color again.
            var count = _ItemSources.Count;
            var totalColors = _SeriesColors.Count;

            return _SeriesColors[count % totalColors];
        }

        private static readonly List<OxyColor> _SeriesColors = InitialiseSeriesColors();

        private static List<OxyColor> InitialiseSeriesColors()
        {
            List<string> seriesColors =
            [
                "#FF0000",
                "#00FF00",
                "#0000FF",
                "#FFFF00",
                "#00FFFF",
                "#FF00FF",
                "#FFA500",
                "#800080",
                "#A52A2A",
                "#FFC0CB"
            ];

            // Parsed once for the class and shared by every instance, so all diagrams use the same
            // order of colors.
            return seriesColors
                .Select(Business.ColorParser.ParseStringColorToOxyColor)
                .ToList();
        }
    }
}
