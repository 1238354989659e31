using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;

using OneOf;

using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.ReturnValues;
using PelroVan.WPF.Models;
using SiMon_Host.Instance;

using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Data;

namespace PelroVan.WPF.ViewModels;

/// <summary>
/// ViewModel for the local host instance terminal view that displays and manages host instance log messages.
/// </summary>
/// <remarks>
/// This ViewModel is responsible for displaying host instance status, log events, and notifications.
/// It handles message filtering, auto-scrolling, and log retention management.
/// </remarks>
public partial class LocalHostViewModel : ObservableObject
{
    private readonly IHostInstance _HostInstance;
    private readonly IDispatcherService _DispatcherService;
    private readonly ISimonDialogService _DialogService;
    private readonly IMessenger _Messenger;

    /// <summary>
    /// Main collection of all host log messages.
    /// </summary>
    private readonly List<HostLoggingItem> _Messages = [];

    /// <summary>
    /// Set of currently selected system names for filtering.
    /// </summary>
    private readonly HashSet<string> _SelectedSystems = [];

    /// <summary>
    /// List of available host systems with selection state.
    /// </summary>
    private readonly List<SelectableItem<string>> _AvailableHostSystems = [];

    /// <summary>
    /// Dictionary cache for quick lookup of host systems.
    /// </summary>
    private readonly Dictionary<string, SelectableItem<string>> _HostSystems = [];

    /// <summary>
    /// Semaphore for thread-safe collection modifications.
    /// </summary>
    private readonly SemaphoreSlim _CollectionSemaphore = new(1, 1);

    #region Observable Properties

    /// <summary>
    /// Gets or sets the currently selected host log message in the UI.
    /// </summary>
    [ObservableProperty]
    private HostLoggingItem? _SelectedHostMessage;

    /// <summary>
    /// Gets or sets the most recent host log message.
    /// </summary>
    [ObservableProperty]
    private HostLoggingItem? _LatestHostMessage;


    [ObservableProperty]
    private ICollectionView _HostMessageView;

    [ObservableProperty]
    private ICollectionView _HostMessageSystemView;

    /// <summary>
    /// Gets or sets the current message displayed in the toast notification.
    /// </summary>
    [ObservableProperty]
    private string _ToastMessage = string.Empty;

    /// <summary>
    /// Gets or sets the current busy indicator message.
    /// </summary>
    [ObservableProperty]
    private string _BusyMessage = string.Empty;

    /// <summary>
    /// Gets or sets a value indicating whether the host instance has been started.
    /// </summary>
    [ObservableProperty]
    private bool _HostInstanceHasBeenStarted;

    /// <summary>
    /// Gets or sets the current status of the host instance.
    /// </summary>
    [ObservableProperty]
    private HostInstanceStatus _CurrentHostStatus;

    /// <summary>
    /// Gets or sets the maximum number of log items to retain.
    /// Setting this value may automatically trim older logs.
    /// </summary>
    [ObservableProperty]
    private int _LogItemsToKeep = 10000;

    /// <summary>
    /// Gets or sets a value indicating whether the view should automatically scroll to new items.
    /// </summary>
    [ObservableProperty]
    private bool _ScrollToNewItems = true;

    /// <summary>
    /// Gets or sets a value indicating whether to show timestamps in log messages.
    /// </summary>
    [ObservableProperty]
    private bool _ShowTimestamp = true;

    /// <summary>
    /// Gets or sets a value indicating whether to show system names in log messages.
    /// </summary>
    [ObservableProperty]
    private bool _ShowSystem = true;

    /// <summary>
    /// Gets or sets a value indicating whether to show detailed log information.
    /// </summary>
    [ObservableProperty]
    private bool _ShowLogDetails = false;

    /// <summary>
    /// Gets or sets a value indicating whether the host log view is active.
    /// </summary>
    [ObservableProperty]
    private bool _HostLogIsActive = true;

    /// <summary>
    /// Gets or sets a value indicating whether the notification toast is visible.
    /// </summary>
    [ObservableProperty]
    private bool _IsToastVisible;

    /// <summary>
    /// Gets or sets a value indicating whether the view is in a busy state.
    /// </summary>
    [ObservableProperty]
    private bool _IsBusy;

    /// <summary>
    /// Gets or sets the current string filter for log messages.
    /// </summary>
    [ObservableProperty]
    private string _StringFilter = string.Empty;

    /// <summary>
    /// Gets or sets a value indicating whether the filter settings panel is visible.
    /// </summary>
    [ObservableProperty]
    private bool _ShowFilterSettings;

    #endregion

    #region Constructor

    public LocalHostViewModel(
        IHostInstance hostInstance,
        IDispatcherService dispatcherService,
        ISimonDialogService dialogService,
        IMessenger messenger)
    {
        _HostInstance = hostInstance;
        _DispatcherService = dispatcherService;
        _DialogService = dialogService;
        _Messenger = messenger;

        // The default view wraps the plain list, which does not signal changes. Every add or trim
        // must therefore be followed by a Refresh for the UI to update.
        HostMessageView = CollectionViewSource.GetDefaultView(_Messages);
        // Sorting by Timestamp descending shows the newest entry first, independent of the list
        // order.
        HostMessageView.SortDescriptions.Add(new SortDescription(nameof(HostLoggingItem.Timestamp), ListSortDirection.Descending));

        HostMessageSystemView = CollectionViewSource.GetDefaultView(_AvailableHostSystems);

        HostMessageView.Filter = obj => MessageFilter(obj);

        _HostInstance.StatusChanged += HostInstance_StatusChanged;
        _HostInstance.HostLog += HostInstance_HostLog;

        // This goes through AddLogItem, so it appears once the dispatcher runs the queued add
        // rather than during construction.
        AddSystemMessage("Press [Start] to start the host instance");
    }

    #endregion

    #region Commands

    /// <summary>
    /// Starts the host instance if it hasn't been started already.
    /// </summary>
    [RelayCommand]
    private async Task StartHostInstance()
    {
        // The flag is set before the thread starts, so a second command invocation returns here
        // and the host is started only once.
        if (HostInstanceHasBeenStarted) return;
        HostInstanceHasBeenStarted = true;
        _HostInstance.StartHostThread();
        await Task.CompletedTask;
    }

    /// <summary>
    /// Updates the maximum number of log items to retain.
    /// Opens a dialog to get the new value from the user.
    /// </summary>
    [RelayCommand]
    private async Task UpdateLogItemsToKeep()
    {
        var result = await _DialogService.SendUserInputRequest(
            "Please enter how many logs you want to keep",
            "Enter log-count",
            LogItemsToKeep.ToString());

        // Any result other than a string, such as a cancelled dialog, leaves the cap unchanged.
        if (result.TryPickT0(out string selectedValue, out var info))
        {
            // Non-numeric and negative input is ignored and the cap stays unchanged. Zero is
            // accepted and keeps no entries.
            if (int.TryParse(selectedValue, out int newCount) && newCount >= 0)
                LogItemsToKeep = newCount;
        }
    }

    /// <summary>
    /// Toggles the selection state of a specific system in the filter.
    /// </summary>
    /// <param name="systemHelper">The system selectable item to toggle.</param>
    [RelayCommand]
    private async Task ToggleSystem(SelectableItem<string> systemHelper)
    {
        if (systemHelper == null) return;

        string system = systemHelper.Item;
        bool wasSelected = systemHelper.IsSelected;
        bool isNowSelected = !wasSelected;

        // Toggling flips the item state first. _SelectedSystems is then updated to match, and the
        // two must stay in step for the filter to agree with the checkboxes.
        systemHelper.IsSelected = isNowSelected;

        if (isNowSelected)
        {
            _SelectedSystems.Add(system);
        }
        else
        {
            _SelectedSystems.Remove(system);
        }

        // Refresh reapplies MessageFilter, because the view does not track changes to
        // _SelectedSystems.
        HostMessageView?.Refresh();
        await Task.CompletedTask;
    }

    /// <summary>
    /// Enables automatic following of the newest log items.
    /// </summary>
    [RelayCommand]
    private async Task EnableLogFollowing()
    {
        ScrollToNewItems = true;
        await Task.CompletedTask;
    }

    /// <summary>
    /// Shows details for the currently selected log item.
    /// </summary>
    [RelayCommand]
    private async Task ShowLogDetail()
    {
        ShowLogDetails = true;
        await Task.CompletedTask;
    }

    #endregion

    #region Filtering

    /// <summary>
    /// Determines if a log message passes the current filter criteria.
    /// </summary>
    /// <param name="item">The log message item to evaluate.</param>
    /// <returns>True if the message passes all filters; otherwise false.</returns>
    private bool MessageFilter(object item)
    {
        if (item is not HostLoggingItem message)
            return false;

        // Apply string and system filters
        var stringResult = StringFilterApplies(message.DisplayMessage);
        var systemResult = SystemFilterApplies(message.System);

        // IsT0 means the filter is unset. AsT1 is only read when the result actually holds the
        // bool case.
        bool stringAppliesToAll = stringResult.IsT0;
        bool systemAppliesToAll = systemResult.IsT0;

        // A filter that applies to all defers to the other filter's result
        if (stringAppliesToAll && systemAppliesToAll)
            return true;
        if (stringAppliesToAll)
            return systemResult.AsT1;
        if (systemAppliesToAll)
            return stringResult.AsT1;

        // Both filters are set, so an entry must match the text and belong to a selected source.
        return systemResult.AsT1 && stringResult.AsT1;
    }

    /// <summary>
    /// Checks if a message matches the string filter.
    /// </summary>
    /// <param name="message">The message to check.</param>
    /// <returns>
    /// <see cref="AppliesToAll"/> if no string filter is set;
    /// otherwise true if the string filter is contained in the message.
    /// </returns>
    private OneOf<AppliesToAll, bool> StringFilterApplies(string message)
    {
        string filter = StringFilter;

        // An empty or whitespace-only filter counts as unset, so typing spaces never hides
        // entries.
        if (string.IsNullOrWhiteSpace(filter))
            return new AppliesToAll();

        // The match is case-insensitive. For example, the filter "err" matches "Connection ERROR".
        return message.Contains(filter, StringComparison.InvariantCultureIgnoreCase);
    }

    /// <summary>
    /// Checks if a system name matches the current system filter.
    /// </summary>
    /// <param name="system">The system name to check.</param>
    /// <returns>
    /// <see cref="AppliesToAll"/> if no systems are selected;
    /// otherwise true if the system is in the selected systems.
    /// </returns>
    private OneOf<AppliesToAll, bool> SystemFilterApplies(string system)
    {
        // An empty selection means no source filter, so clearing every toggle shows all sources
        // again rather than none.
        if (_SelectedSystems.Count == 0)
            return new AppliesToAll();

        return _SelectedSystems.Contains(system);
    }

    #endregion

    #region Event Handlers

    /// <summary>
    /// Handler for when the host instance status changes.
    /// </summary>
    /// <param name="sender">The sender of the event.</param>
    /// <param name="e">The status change args.</param>
    private void HostInstance_StatusChanged(object? sender, HostStatusChangedEventArgs e)
    {
        var newStatus = e.NewStatus;
        var oldStatus = e.OldStatus;

        // The status and the system message are set on the UI thread later, while the messenger
        // send below runs at once on the host's thread. Receivers may see the change before this
        // view shows it.
        _DispatcherService.InvokeAsync(() =>
        {
            CurrentHostStatus = newStatus;
            AddSystemMessage($"[SYSTEM] Host instance changed status from {e.OldStatus} to {e.NewStatus}");
        });

        _Messenger.Send(new HostStatusChangeMessage(oldStatus, newStatus));
    }

    /// <summary>
    /// Handler for new host log entries.
    /// </summary>
    /// <param name="sender">The sender of the event.</param>
    /// <param name="e">The logging item that triggered the event.</param>
    private void HostInstance_HostLog(object? sender, HostLoggingItem e)
    {
        // This guards against an event that arrives on the host thread just after the handler is
        // detached.
        if (!HostLogIsActive) return;

        AddLogItem(e, refresh: true);
    }

    #endregion

    #region Collection Management

    /// <summary>
    /// Adds a system message to the log view.
    /// </summary>
    /// <param name="message">The message text.</param>
    /// <param name="refresh">Whether to refresh the collection view after adding.</param>
    private void AddSystemMessage(string message, bool refresh = true)
    {
        // System messages use the source name "SYSTEM", so they also appear as a selectable source
        // in the filter list.
        AddLogItem(new HostLoggingItem("SYSTEM", message, DateTime.Now), refresh);
    }

    /// <summary>
    /// Adds a log item to the collection with thread safety.
    /// </summary>
    /// <param name="item">The log item to add.</param>
    /// <param name="refresh">Whether to refresh the collection view after adding.</param>
    private void AddLogItem(HostLoggingItem item, bool refresh = true)
    {
        // The host raises log events on its own thread. Marshalling through the dispatcher keeps
        // list, view and property changes on the UI thread.
        _DispatcherService.InvokeAsync(() =>
        {
            try
            {
                // Both the add and the trim change _Messages, and the view enumerates that list on
                // Refresh. The semaphore keeps each add, trim and refresh together as one step.
                _CollectionSemaphore.Wait();
                LatestHostMessage = item;
                _Messages.Add(item);

                TrimOldLogItems();

                if (refresh)
                    HostMessageView?.Refresh();

                UpdateHostSystems(item.System);
            }
            finally
            {
                // Releasing in finally keeps the semaphore at one slot even if a refresh or a
                // property-changed handler throws; otherwise every later add would block forever.
                _CollectionSemaphore.Release();
            }
        });
    }

    /// <summary>
    /// Updates the host systems collection when a new system is encountered.
    /// </summary>
    /// <param name="system">The system name to add if not already present.</param>
    private void UpdateHostSystems(string system)
    {
        // Each source name is added once. _HostSystems gives a constant-time lookup, while
        // _AvailableHostSystems keeps the order of first appearance for the view.
        if (_HostSystems.ContainsKey(system))
            return;

        var systemItem = new SelectableItem<string>(system, system);
        _HostSystems.Add(system, systemItem);
        _AvailableHostSystems.Add(systemItem);

        HostMessageSystemView?.Refresh();
    }

    #endregion

    #region Messaging

    /// <summary>
    /// Registers message handlers for incoming messages.
    /// </summary>
    public void RegisterMessageHandler()
    {
        _Messenger.Register<ToastMessage>(this, (_, o) => ShowToastMessage(o.Message));
        _Messenger.Register<BusyMessage>(this, (_, o) => ShowBusy(o.IsBusy, o.Message));
    }

    #endregion

    #region Notification Methods

    /// <summary>
    /// Shows the toast notification with the specified message.
    /// </summary>
    /// <param name="message">The message to display.</param>
    private void ShowToastMessage(string message)
    {
        // Setting the flag to false first makes a new toast raise a change even when one is
        // already visible, so a binding that reacts to the transition shows it again.
        IsToastVisible = false;
        ToastMessage = message;
        IsToastVisible = true;
    }

    /// <summary>
    /// Shows or hides the busy indicator with an optional message.
    /// </summary>
    /// <param name="isBusy">Whether the view is busy.</param>
    /// <param name="message">The busy message to display.</param>
    private void ShowBusy(bool isBusy, string message = "")
    {
        IsBusy = isBusy;
        BusyMessage = message;
    }

    /// <summary>
    /// Handles changes to the log items to keep property.
    /// </summary>
    partial void OnLogItemsToKeepChanged(int value)
    {
        // A lower cap is applied at once rather than on the next entry. This runs on the caller's
        // thread without taking the semaphore.
        TrimOldLogItems();
        HostMessageView?.Refresh();
    }

    /// <summary>
    /// Trims excess log items based on the current limit.
    /// </summary>
    private void TrimOldLogItems()
    {
        // Example: with 10005 entries and a cap of 10000, five entries are removed from the front
        // of the list. A cap of zero empties the list.
        int itemsToRemove = _Messages.Count - LogItemsToKeep;
        if (itemsToRemove <= 0)
            return;

        for (int i = 0; i < itemsToRemove; i++)
        {
            // Index 0 holds the oldest entry because entries are only ever appended, so trimming
            // drops the oldest first. The Timestamp sort applies only to the view, not to this
            // list.
            _Messages.RemoveAt(0);
        }
    }

    /// <summary>
    /// Handles changes to the show timestamp property.
    /// </summary>
    /// <param name="value">The new value.</param>
    partial void OnShowTimestampChanged(bool value) => 
        PelroVan.WPF.Business.TraceHelper.TraceBoolPropertyChange(value);

    /// <summary>
    /// Handles changes to the show system property.
    /// </summary>
    /// <param name="value">The new value.</param>
    partial void OnShowSystemChanged(bool value) =>
        PelroVan.WPF.Business.TraceHelper.TraceBoolPropertyChange(value);

    /// <summary>
    /// Handles changes to the host log active property.
    /// Subscribes or unsubscribes from log events based on the new value.
    /// </summary>
    /// <param name="value">Whether logging is active.</param>
    partial void OnHostLogIsActiveChanged(bool value)
    {
        // Adding the handler here makes the constructor's subscription plus this one fire twice if
        // the value is set to true while already subscribed. The generated setter only calls this
        // on an actual change, which prevents that.
        if (value)
        {
            _HostInstance.HostLog += HostInstance_HostLog;
            Trace.TraceInformation("Enabled host log event handler");
        }
        else
        {
            _HostInstance.HostLog -= HostInstance_HostLog;
            Trace.TraceInformation("Disabled host log event handler");
        }
    }

    #endregion

    #region Nested Types

    /// <summary>
    /// Marker result indicating that a filter is not set and therefore applies to all items.
    /// </summary>
    public readonly struct AppliesToAll
    {
        public AppliesToAll()
        {
        }
    }

    #endregion
}
