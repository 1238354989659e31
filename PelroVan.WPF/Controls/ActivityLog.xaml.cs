/*
 * WPF user control that shows log entries from a bound collection view and filters them by search
 * text and by per-priority toggles. When a view is assigned through ActivityLogView, its Filter is
 * set to this control's predicate. Changing the search text or toggling a priority calls Refresh
 * so the predicate runs again over every entry. While the control is loaded, it listens to the
 * view's CollectionChanged and scrolls the grid to the end when ScrollToBottom is on. The
 * remaining dependency properties expose display options and a clear command for the host to bind.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Animation = System.Windows.Media.Animation;

namespace PelroVan.WPF.Controls;
[INotifyPropertyChanged]
public partial class ActivityLog : UserControl
{
    public ActivityLog()
    {
        InitializeComponent();
    }
    #region Events
    /// <summary>
    /// Each change to the view's contents triggers a scroll attempt toward the newest row. This
    /// only happens between Loaded and Unloaded, while the handler is attached.
    /// </summary>
    private void ActivityLogView_CollectionChanged(object sender,
        NotifyCollectionChangedEventArgs e)
    {
        AutoScroll();
    }
    #endregion
    [ObservableProperty]
    private string _FilterString = "";
    partial void OnFilterStringChanged(string value)
    {
        // Refresh runs ActivityLogFilter over every item again. The null-conditional covers the
        // case where no view has been bound yet.
        ActivityLogView?.Refresh();
    }
    [RelayCommand]
    private void ToggleMessageTypeFilter(MessagePriority messagePriority)
    {
        switch (messagePriority)
        {
            case MessagePriority.Info:
                InfoMessagesAreActive = !InfoMessagesAreActive;
                break;

            case MessagePriority.PriorityInfo:
                PriorityInfoMessagesAreActive = !PriorityInfoMessagesAreActive;
                break;

            case MessagePriority.Success:
                SuccessMessagesAreActive = !SuccessMessagesAreActive;
                break;

            case MessagePriority.Warn:
                WarningMessagesAreActive = !WarningMessagesAreActive;
                break;

            case MessagePriority.Error:
                ErrorMessagesAreActive = !ErrorMessagesAreActive;
                break;

            case MessagePriority.Trace:
                TraceMessagesAreActive = !TraceMessagesAreActive;
                break;
        }

        // The flags are only read inside the filter predicate, so the view must be re-evaluated
        // for rows to appear or disappear.
        ActivityLogView?.Refresh();
    }
    [ObservableProperty]
    private bool _ScrollToBottom = false;
    [RelayCommand]
    private void AutoScroll()
    {
        // The grid's ScrollViewer is reached by treating its first visual child as a Decorator
        // that wraps it. If the template has a different shape, the type checks fail and nothing
        // scrolls.
        if (DataGrid.Items.Count > 0 && ScrollToBottom)
        {
            if (VisualTreeHelper.GetChild(DataGrid, 0) is Decorator border)
            {
                if (border.Child is ScrollViewer scrollViewer)
                {
                    scrollViewer.ScrollToEnd();
                }
            };
        }
    }

    [ObservableProperty]
    private bool _InfoMessagesAreActive = true;

    [ObservableProperty]
    private bool _PriorityInfoMessagesAreActive = true;

    [ObservableProperty]
    private bool _SuccessMessagesAreActive = true;

    [ObservableProperty]
    private bool _WarningMessagesAreActive = true;

    [ObservableProperty]
    private bool _ErrorMessagesAreActive = true;

    /// <summary>
    /// Trace entries start hidden and appear only after their toggle is turned on.
    /// </summary>
    [ObservableProperty]
    private bool _TraceMessagesAreActive = false;

    #region Activity Log Filtering
    /// <summary>
    /// The collection view calls this for each item. It returns true only for a clsDateString with
    /// non-blank text that matches the search text and has an active priority. Example: with filter
    /// "disk", an entry "Disk full" at Warn is shown; the same text at Trace is hidden under the
    /// defaults.
    /// </summary>
    private bool ActivityLogFilter(object item)
    {
        if (item is not clsDateString logMessage)
            return false;

        bool filterActive = false;
        bool passesStringFilter = false;
        var message = logMessage.StringValue;

        // Blank messages are always hidden, whatever the filters are set to.
        if (string.IsNullOrWhiteSpace(message))
            return false;

        string filterString = FilterString;
        if (!string.IsNullOrWhiteSpace(filterString))
        {
            filterActive = true;
            // Substring match that ignores case under the current culture, so "ERR" matches
            // "error".
            passesStringFilter = message.Contains(filterString, StringComparison.CurrentCultureIgnoreCase);
        }

        var messageTypeIsActivated = IsCurrentMessageTypeOKToDisplay(logMessage.Priority);

        if (filterActive && !passesStringFilter)
            return false;

        if (!messageTypeIsActivated)
            return false;

        return true;
    }

    private bool IsCurrentMessageTypeOKToDisplay(MessagePriority priority)
    {
        // Any priority value not listed falls to false and is never displayed.
        return priority switch
        {
            MessagePriority.Info => InfoMessagesAreActive,
            MessagePriority.PriorityInfo => PriorityInfoMessagesAreActive,
            MessagePriority.Success => SuccessMessagesAreActive,
            MessagePriority.Warn => WarningMessagesAreActive,
            MessagePriority.Error => ErrorMessagesAreActive,
            MessagePriority.Trace => TraceMessagesAreActive,
            _ => false
        };
    }
    #endregion


    #region Dependency Properties
    public static readonly DependencyProperty ShowFilterProperty =
        DependencyProperty.Register(nameof(ShowFilter),
            typeof(bool), typeof(ActivityLog),
                new PropertyMetadata(true, ShowFilterPropertyChanged));
    public bool ShowFilter
    {
        get => (bool)GetValue(ShowFilterProperty);
        set => SetValue(ShowFilterProperty, value);
    }
    private static void ShowFilterPropertyChanged(DependencyObject d,
                DependencyPropertyChangedEventArgs e)
    {
    }

    public static readonly DependencyProperty ActivityLogViewProperty =
        DependencyProperty.Register(nameof(ActivityLogView),
            typeof(ICollectionView), typeof(ActivityLog),
                new PropertyMetadata(null, ActivityLogViewPropertyChanged));
    public ICollectionView ActivityLogView
    {
        get => (ICollectionView)GetValue(ActivityLogViewProperty);
        set => SetValue(ActivityLogViewProperty, value);
    }
    /// <summary>
    /// Runs when a new value is assigned. A null or non-view value is ignored, and nothing is
    /// undone on the previously bound view.
    /// </summary>
    private static void ActivityLogViewPropertyChanged(DependencyObject d,
                    DependencyPropertyChangedEventArgs e)
    {
        if (d is not ActivityLog control)
            return;
        if (e.NewValue is not ICollectionView collectionView)
            return;

        // The filter is stored on the view object itself. Any other control that displays the same
        // view sees the same filtering.
        collectionView.Filter = control.ActivityLogFilter;
    }

    public static readonly DependencyProperty ShowClearButtonProperty =
    DependencyProperty.Register(nameof(ShowClearButton),
        typeof(bool), typeof(ActivityLog),
            new PropertyMetadata(false, ShowClearButtonPropertyChanged));
    public bool ShowClearButton
    {
        get => (bool)GetValue(ShowClearButtonProperty);
        set => SetValue(ShowClearButtonProperty, value);
    }
    private static void ShowClearButtonPropertyChanged(DependencyObject d,
                DependencyPropertyChangedEventArgs e)
    {
    }
    public static readonly DependencyProperty ClearActivityLogCommandProperty =
        DependencyProperty.Register(nameof(ClearActivityLogCommand),
            typeof(ICommand), typeof(ActivityLog),
                new PropertyMetadata(null, ClearActivityLogCommandPropertyChanged));
    /// <summary>
    /// Stored for binding; nothing in this class invokes it.
    /// </summary>
    public ICommand ClearActivityLogCommand
    {
        get => (ICommand)GetValue(ClearActivityLogCommandProperty);
        set => SetValue(ClearActivityLogCommandProperty, value);
    }

    private static void ClearActivityLogCommandPropertyChanged(DependencyObject d,
        DependencyPropertyChangedEventArgs e)
    {
        if (d is not ActivityLog control)
            return;
    }

    public static readonly DependencyProperty ShowDevOpsViewHeaderProperty =
        DependencyProperty.Register(nameof(ShowDevOpsViewHeader),
            typeof(bool), typeof(ActivityLog),
                new PropertyMetadata(false, ShowDevOpsViewHeaderPropertyChanged));
    public bool ShowDevOpsViewHeader
    {
        get => (bool)GetValue(ShowDevOpsViewHeaderProperty);
        set => SetValue(ShowDevOpsViewHeaderProperty, value);
    }
    private static void ShowDevOpsViewHeaderPropertyChanged(DependencyObject d,
        DependencyPropertyChangedEventArgs e)
    {
        if (d is ActivityLog control
            && e.NewValue is bool showDevOpsHeader)
        {
        }
    }

    #endregion
    private bool _IsCurrentlyLoaded = false;
    /// <summary>
    /// The handler is attached to whichever view is set at load time. Control_Unloaded detaches it
    /// from whichever view is set at unload time, so the view does not keep calling into an
    /// unloaded control.
    /// </summary>
    private void Control_Loaded(object sender, RoutedEventArgs e)
    {
        _IsCurrentlyLoaded = true;
        if (ActivityLogView is not null)
            ActivityLogView.CollectionChanged += ActivityLogView_CollectionChanged;
    }

    private void Control_Unloaded(object sender, RoutedEventArgs e)
    {
        _IsCurrentlyLoaded = false;
        if (ActivityLogView is not null)
            ActivityLogView.CollectionChanged -= ActivityLogView_CollectionChanged;
    }
}
