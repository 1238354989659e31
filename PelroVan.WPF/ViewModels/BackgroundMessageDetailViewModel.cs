/*
 * Shows the cache's background log entries newest first and narrows them with a case-insensitive
 * text filter. Typing into FilterString refreshes the view, and the clear command hands the
 * clearing to the cache.
 */
using System.ComponentModel;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;

namespace PelroVan.WPF.ViewModels
{
    /// <summary>
    /// Das ViewModel für die Darstellung von Hintergrund-Logs
    /// </summary>
    public partial class BackgroundMessageDetailViewModel : ObservableObject
    {
        private readonly clsCacheBase _Cache;
        [ObservableProperty] private ICollectionView _LogCollection;
        [ObservableProperty] private string _FilterString = "";

        /// <inheritdoc />
        public BackgroundMessageDetailViewModel(clsCacheBase cache)
        {
            _Cache = cache;
            // GetDefaultView returns the one view shared by every binding to this same collection,
            // so the sort and filter set here apply wherever that collection is shown through its
            // default view.
            LogCollection = CollectionViewSource.GetDefaultView(cache.BackgroundLogs);
            LogCollection.SortDescriptions.Add(new SortDescription("Timestamp", ListSortDirection.Descending));
            LogCollection.Filter = LogCollectionFilter;

            // An ICollectionView does not rerun its filter on its own, so each change of
            // FilterString forces a Refresh.
            PropertyChanged += (s,e) =>
            {
                if(e.PropertyName == nameof(FilterString))
                    LogCollection?.Refresh();
            };
        }

        /// <summary>
        /// Der ClearLogs Command
        /// </summary>
        public System.Windows.Input.ICommand ClearLogsCommand =>
            new RelayCommand(ClearLogs, () => true);

        private bool LogCollectionFilter(object item)
        {
            var searchString = FilterString;
            // A blank or whitespace filter lets every entry through; otherwise only clsDateString
            // items whose text contains it pass, e.g. "warn" matches "Warning: disk".
            if(string.IsNullOrWhiteSpace(searchString)) return true;
            if(item is not clsDateString dateString) return false;
            return dateString.StringValue.Contains(searchString, StringComparison.OrdinalIgnoreCase);
        }

        private void ClearLogs()
        {
            _Cache.ClearBackgroundLogMessage();
        }
    }
}
