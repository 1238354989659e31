/*
 * Connects a log list to its LocalHostViewModel. Each data context change moves property and
 * collection subscriptions from the old view model to the new one, and starts the host instance
 * when its command allows. Changes to the timestamp and system flags resize their columns.
 * Collection changes scroll the list to its top while ScrollToNewItems is set, and the mouse wheel
 * clears that flag. The list's inner ScrollViewer is found in the visual tree on first use and
 * cached for later scrolls.
 */
using MahApps.Metro.Controls;
using PelroVan.WPF.ViewModels;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace PelroVan.WPF.Views
{
    /// <summary>
    /// The LocalHost Log View
    /// </summary>
    public partial class LocalHostLogView : UserControl
    {
        #region Fields

        /// <summary>
        /// Shared row heights for the filter flyout row: Auto sizes the row to its content, and
        /// zero pixels collapses it.
        /// </summary>
        private static GridLength _AutoGridLength = new(0, GridUnitType.Auto);
        private static GridLength _EmptyGridLength = new(0, GridUnitType.Pixel);

        /// <summary>
        /// Set on the first successful lookup and reused after that; stays null until the
        /// ListView's template has produced children.
        /// </summary>
        private ScrollViewer _ListViewScrollViewer;

        #endregion Fields

        #region Constructors

        /// <summary>
        /// Constructor
        /// </summary>
        public LocalHostLogView()
        {
            this.InitializeComponent();

            this.DataContextChanged += this.LocalHostLogView_DataContextChanged;
        }

        #endregion Constructors

        #region Properties

        /// <summary>
        /// The LocalHostViewModel
        /// </summary>
        public LocalHostViewModel? ViewModel => (LocalHostViewModel?)this.DataContext;

        #endregion Properties

        #region Methods

        private void LocalHostLogView_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Detaches from the replaced view model first so its events no longer drive this view.
            if (e.OldValue is LocalHostViewModel oldViewModel)
            {
                oldViewModel.PropertyChanged -= this.ViewModel_PropertyChanged;
                if (oldViewModel.HostMessageView != null)
                {
                    oldViewModel.HostMessageView.CollectionChanged -= this.HostMessages_CollectionChanged;
                }
            }

            if (this.DataContext is not LocalHostViewModel viewModel)
            {
                return;
            }

            // Handlers are added on every data context change and removed from the previous
            // view model.
            viewModel.PropertyChanged += this.ViewModel_PropertyChanged;

            // HostMessageView is checked only here; if it is null at this point, no collection
            // handler is attached for this view model.
            if (viewModel.HostMessageView != null)
            {
                viewModel.HostMessageView.CollectionChanged += this.HostMessages_CollectionChanged;
            }

            // Runs on each new view model, and only when the command exists and CanExecute returns
            // true.
            var cmd = viewModel.StartHostInstanceCommand;
            if (cmd?.CanExecute(null) == true) cmd.Execute(null);
        }

        private void ViewModel_PropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only the two column-visibility flags are handled; any other property name does
            // nothing.
            switch (e.PropertyName)
            {
                case nameof(LocalHostViewModel.ShowTimestamp):
                    var timestampColumn = this.TimestampColumn;
                    if (ViewModel!.ShowTimestamp)
                    {
                        // The width is applied, UpdateLayout forces a synchronous layout pass, and
                        // the same width is applied again; hiding needs a single call with zeros.
                        MarkupExtensions.RangeColumn.ApplyWidth(timestampColumn, 80, 80, 80);

                        this.UpdateLayout();
                        MarkupExtensions.RangeColumn.ApplyWidth(timestampColumn, 80, 80, 80);
                    }
                    else
                    {
                        MarkupExtensions.RangeColumn.ApplyWidth(timestampColumn, 0, 0, 0);
                    }
                    break;

                case nameof(LocalHostViewModel.ShowSystem):
                    var systemColumn = this.SystemColumn;
                    if (ViewModel!.ShowSystem)
                    {
                        // Same two-step apply as the timestamp column, with 120 as the last
                        // argument.
                        MarkupExtensions.RangeColumn.ApplyWidth(systemColumn, 80, 80, 120);

                        this.UpdateLayout();
                        MarkupExtensions.RangeColumn.ApplyWidth(systemColumn, 80, 80, 120);
                    }
                    else
                    {
                        MarkupExtensions.RangeColumn.ApplyWidth(systemColumn, 0, 0, 0);
                    }
                    break;

                default:
                    break;
            }
        }

        private void HostMessages_CollectionChanged(object? sender, NotifyCollectionChangedEventArgs e)
        {
            // Auto-scroll stops once the wheel has cleared the flag; otherwise any add, remove or
            // reset scrolls the list.
            if (!this.ViewModel!.ScrollToNewItems)
            {
                return;
            }

            this.ScrollListViewToTop();
        }

        private void ListViewPreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            // Leaving Handled false lets the wheel event reach the ListView, so it still scrolls
            // after following is turned off.
            this.ViewModel!.ScrollToNewItems = false;
            e.Handled = false;
        }

        private void FilterSettingsFlyoutOpenChanged(object sender, RoutedEventArgs e)
        {
            // Events from a sender that is not a MahApps Flyout are ignored.
            var MahAppsFlyout = (sender as Flyout);
            if (MahAppsFlyout == null)
                return;
            var isFlyoutOpen = MahAppsFlyout.IsOpen;
            this.FilterSettingsFlyoutRow.Height = isFlyoutOpen ? _AutoGridLength : _EmptyGridLength;
            System.Diagnostics.Trace.TraceInformation("Flyout is now " + (isFlyoutOpen ? "open" : "close"));
        }

        private void ListViewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Sets only the view model flag; this handler does not read the clicked item.
            this.ViewModel!.ShowLogDetails = true;
        }

        private void FollowLogButtonChecked(object sender, RoutedEventArgs e)
        {
            // Jumps to the top as soon as the button is checked, without waiting for the next
            // collection change.
            this.ScrollListViewToTop();
        }

        private void ScrollListViewToBottom()
        {
            this.FindListViewScrollViewer();

            _ListViewScrollViewer?.ScrollToBottom();
        }

        private void ScrollListViewToTop()
        {
            this.FindListViewScrollViewer();

            _ListViewScrollViewer?.ScrollToHome();
        }

        private void FindListViewScrollViewer()
        {
            if (_ListViewScrollViewer is not null)
                return;

            var listView = this.LogsListView;

            // Returning without caching lets a later call retry once the template has been
            // applied.
            if (VisualTreeHelper.GetChildrenCount(listView) == 0)
                return;

            // Expects a ScrollViewer as the first child of the list's first visual child; the cast
            // throws InvalidCastException otherwise.
            var listViewItemsPresenter = (FrameworkElement)VisualTreeHelper.GetChild(listView, 0);
            _ListViewScrollViewer = (ScrollViewer)VisualTreeHelper.GetChild(listViewItemsPresenter, 0);
        }

        #endregion Methods
    }
}
