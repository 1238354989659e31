/*
 * Drives a login screen where the user picks online mode, plain offline mode, or reopens a recent
 * offline project whose database settings come from either an ini file or a Docker container.
 * Recent projects are read from local storage into a list, shown through a sorted and filtered
 * collection view; the constructor leaves that list empty until ReloadData runs. Choosing a recent
 * project resolves its database settings, starts a background task that rebuilds the shared host
 * instance, saves a new last-opened time, and sends the task out in a
 * HostModeHasBeenSelectedMessage. Busy and toast messages from the messenger are moved onto the
 * dispatcher to drive the overlay properties.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.Messages;
using SiMon_Common.ReturnValues;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Diagnostics;
using SiMon_Host.Instance;
using PelroVan.WPF.Login.Messages;
using PelroVan.WPF.Login.Enums;


namespace PelroVan.WPF.Login.ViewModels
{
    public partial class OnlineOrOfflineSelectionViewModel : ObservableObject
    {
        private readonly IHostInstanceBuilder _HostInstanceBuilder;
        private readonly IMsSqlDockerDatabaseService _DockerDBService;
        private readonly IDockerService _DockerService;
        private readonly IDBSettingsService _IniFileService;
        private readonly ILocalStorageService _LocalStorageService;
        private readonly ISimonDialogService _DialogService;
        private readonly IMessenger _Messenger;
        private readonly IDispatcherService _DispatcherService;

        /// <summary>
        /// Wraps the _RecentDevOpsProjects list itself, so it reflects whatever the list holds, but
        /// only after Refresh is called.
        /// </summary>
        [ObservableProperty] private ICollectionView _RecentDevOpsProjectsView;
        [ObservableProperty] private RecentDevOpsProject? _SelectedRecentDevOpsProject;
        [ObservableProperty] private bool _HasRecentDevOpsProjects;

        /// <summary>
        /// A plain List raises no change notifications, which is why every change to it is followed
        /// by a Refresh of the view.
        /// </summary>
        private readonly List<RecentDevOpsProject> _RecentDevOpsProjects = new();
        
        #region Message properties
        [ObservableProperty] private string _BusyMessage = string.Empty;
        [ObservableProperty] private string _ToastMessage = string.Empty;

        [ObservableProperty] private bool _IsCurrentlyBusy = false;
        [ObservableProperty] private bool _IsToastVisible = false;
        [ObservableProperty] private bool _AllowCancel = false;
        /// <summary>
        /// Holds the cancel action of the current cancellable busy message; it is null otherwise,
        /// so CancelBusy then does nothing.
        /// </summary>
        private Action? _BusyCancelAction;
        #endregion
        #region Filter
        [ObservableProperty]
        private string _StringFilter = string.Empty;

        /// <summary>
        /// Refresh re-runs FilterRecentDevOpsProject over every item, so the view re-filters on
        /// each change of the filter text.
        /// </summary>
        partial void OnStringFilterChanged(string value)
        {
            RecentDevOpsProjectsView?.Refresh();
        }
        #endregion
        #region Busy
        /// <summary>
        /// Only traces the change; the overlay itself binds to IsCurrentlyBusy.
        /// </summary>
        partial void OnIsCurrentlyBusyChanged(bool value)
        {
            if (value)
                Trace.TraceInformation("Window is now busy");
            else
                Trace.TraceInformation("Window is not busy anymore");
        }
        #endregion
        public OnlineOrOfflineSelectionViewModel(IHostInstanceBuilder hostInstanceBuilder, IMsSqlDockerDatabaseService dockerDBService, IDockerService dockerService, IDBSettingsService iniFileService, ILocalStorageService localStorageService, ISimonDialogService dialogService, IMessenger messenger, IDispatcherService dispatcherService)
        {
            _HostInstanceBuilder = hostInstanceBuilder;
            _DockerDBService = dockerDBService;
            _DockerService = dockerService;
            _IniFileService = iniFileService;
            _LocalStorageService = localStorageService;
            _DialogService = dialogService;
            _Messenger = messenger;
            _DispatcherService = dispatcherService;

            // Newest projects come first because the view sorts by LastTimeOpened descending; the
            // filter is applied on top of that order.
            RecentDevOpsProjectsView = CollectionViewSource.GetDefaultView(_RecentDevOpsProjects);
            RecentDevOpsProjectsView.SortDescriptions.Add(new SortDescription
                (nameof(RecentDevOpsProject.LastTimeOpened), ListSortDirection.Descending)
            );
            RecentDevOpsProjectsView.Filter = FilterRecentDevOpsProject;

            RegisterMessageHandler();
        }

        private void RegisterMessageHandler()
        {
            if (_Messenger is null)
                return;

            // Busy messages
            _Messenger.Register<BusyMessage>(this, HandleBusyMessage);

            // Toast messages
            _Messenger.Register<ToastMessage>(this, HandleToastMessage);
        }

        #region DataLoading

        /// <summary>
        /// HasRecentDevOpsProjects comes from the unfiltered list count, so it stays true even when
        /// the filter hides every item.
        /// </summary>
        [RelayCommand]
        private async Task ReloadData()
        {
            await LoadRecentDevOpsProjects();
            HasRecentDevOpsProjects = _RecentDevOpsProjects.Count > 0;
        }
        #endregion
        #region Options
        [RelayCommand]
        private async Task SelectOnline()
        {
            // Online mode passes a null startup task, so the receiver gets no prebuilt host.
            _Messenger.Send(new HostModeHasBeenSelectedMessage(OnlineOrOfflineResult.Online, null));
            await Task.CompletedTask;
        }

        [RelayCommand]
        private async Task SelectOffline()
        {
            // Plain offline mode also passes null, unlike opening a recent project, which supplies
            // a running build task.
            _Messenger.Send(new HostModeHasBeenSelectedMessage(OnlineOrOfflineResult.Offline, null));
            await Task.CompletedTask;
        }
        #endregion
        #region Options section

        [RelayCommand]
        private async Task SelectRecentDevOpsProject(RecentDevOpsProject item)
        {
            if (item is null)
                return;

            // Dispatches on the runtime type to the matching overload; any other subtype falls
            // through and nothing happens.
            switch (item)
            {
                case RecentIniDevOpsProject iniProject:
                    await SelectRecentDevOpsProject(iniProject);
                    break;

                case RecentDockerDevOpsProject dockerProject:
                    await SelectRecentDevOpsProject(dockerProject);
                    break;
            }
        }

        private async Task SelectRecentDevOpsProject(RecentIniDevOpsProject item)
        {
            if (item is null)
                return;

            var path = item.DBFilePath;

            // Fails both when the read returns false and when it reports success but leaves the
            // output null; either way the user sees the path and nothing is sent.
            if (!TryLoadIniFile(path, out var databaseSettings) || databaseSettings is null)
            {
                await _DialogService.SendNotification("Failure", $"Could not load file: '{path}'");
                return;
            }

            // Settings stored with the project take precedence; the defaults apply only when the
            // project has none.
            HostStartupSettings startupSettings = item.StartupSettings ?? new()
            {
                GlobalDebugMode = 5,
                EnableLoggingCallbacks = true,
                Silent = true,
            };

            // The task starts at once on the thread pool and is not awaited here; the receiver of
            // the message awaits it while the timestamp is saved.
            var startupTask = BuildInitTask(databaseSettings, startupSettings);

            // Update the timestamp of the recent project
            item.LastTimeOpened = DateTime.Now;
            await _LocalStorageService.UpdateOrInsertRecentDevOpsProject(item);
            _Messenger.Send(new HostModeHasBeenSelectedMessage(OnlineOrOfflineResult.Offline, startupTask));
        }

        private async Task SelectRecentDevOpsProject(RecentDockerDevOpsProject item)
        {
            if (item is null)
                return;

            string containerID = item.ContainerID;

            var settingsResult = await TryGetContainerData(containerID);

            // Any non-success result returns silently here, because TryGetContainerData has
            // already shown a dialog or toast for it.
            if (!settingsResult.TryPickT0(out var success, out _))
                return;

            var databaseSettings = success.Value;

            HostStartupSettings startupSettings = item.StartupSettings ?? new()
            {
                GlobalDebugMode = 5,
                EnableLoggingCallbacks = true,
                Silent = true,
            };

            var startupTask = BuildInitTask(databaseSettings, startupSettings);

            // Update the timestamp of the recent project
            item.LastTimeOpened = DateTime.Now;
            await _LocalStorageService.UpdateOrInsertRecentDevOpsProject(item);
            _Messenger.Send(new HostModeHasBeenSelectedMessage(OnlineOrOfflineResult.Offline, startupTask));
        }


        /// <summary>
        /// Removes a host from the history list
        /// </summary>
        /// <param name="item"></param>
        [RelayCommand]
        private async Task RemoveRecentDevOpsProject(RecentDevOpsProject item)
        {
            // After removing the item, ReloadData rereads storage, which also queries the running
            // state of every Docker container again.
            if (item is null)
                return;

            // Remove from local storage
            await _LocalStorageService.RemoveRecentDevOpsProject(item);

            // Refresh data grid
            await ReloadData();
            RecentDevOpsProjectsView?.Refresh();
        }
        #endregion

        #region Helper Methods
        private bool TryLoadIniFile(string filePath, out clsIniOutput? parsedResult)
        {
            parsedResult = null;
            return _IniFileService.ReadSettings(filePath, ref parsedResult);
        }

        /// <summary>
        /// Folds the three outcomes of GetDatabaseSettings into success or a plain Error, first
        /// giving the user feedback. For example, a daemon-offline result shows the toast "Docker
        /// daemon is offline" and returns Error, so the caller stops without opening anything.
        /// </summary>
        private async Task<OneOf<Success<clsIniOutput>, Error>> TryGetContainerData(string containerID)
        {
            var result = await _DockerDBService.GetDatabaseSettings(containerID);

            await result.Match<Task>(
                _ => Task.CompletedTask, // Nothing to do in case of success
                error => _DialogService.SendNotification("Error", $"Error while fetching database settings: {error.Value.ToDialogString(true)}"),
                daemonOffline => ShowToastAsync(true, "Docker daemon is offline") // Show notification that the daemon is offline
            );

            return result.TryPickT0(out var success, out _) ? success : new Error();
        }

        private Task<OfflineHostParameter> BuildInitTask(clsIniOutput databaseSettings, HostStartupSettings startupSettings)
        {
            // The steps run in order: reset clears the previous build, then the startup and
            // database settings and the services are set before the host is built, and the result
            // is returned together with the settings it was built from.
            return Task.Run(async () =>
            {
                // Reset the host builder
                await _HostInstanceBuilder.Reset();

                // Initialise the settings
                _HostInstanceBuilder.InitHostStartupSettings(startupSettings);
                _HostInstanceBuilder.InitDatabaseSettings(databaseSettings);

                // Initialise the services
                _HostInstanceBuilder.InitialiseServices();
                var hostInstance = _HostInstanceBuilder.BuildHostInstance();


                return new OfflineHostParameter(hostInstance, startupSettings, databaseSettings);
            });
        }

        /// <summary>
        /// Items that are not projects are hidden and a blank filter shows all of them. Otherwise
        /// an item matches on its path or container ID, then on its printable startup settings,
        /// ignoring case; for example, the filter "abc" matches the container ID "xyzABC1".
        /// </summary>
        private bool FilterRecentDevOpsProject(object item)
        {
            if (item is not RecentDevOpsProject project)
                return false;

            if (string.IsNullOrWhiteSpace(StringFilter))
                return true;

            // Filter for specific properties
            bool appliesPartially = FilterAppliesToSpecificProject(project);
            if (appliesPartially)
                return true;

            // Filter on the full string
            var hostStartupString = project.StartupSettings?.GetPrintableString();
            if (!string.IsNullOrWhiteSpace(hostStartupString) && hostStartupString.Contains(StringFilter, StringComparison.InvariantCultureIgnoreCase))
                return true;

            return false;
        }

        /// <summary>
        /// Check if the filter applies to a specific property
        /// </summary>
        /// <remarks>
        /// This combines all checks into one function for better readability
        /// </remarks>
        private bool FilterAppliesToSpecificProject(RecentDevOpsProject project)
        {
            // Only the property that identifies the project type is checked: the settings file
            // path for ini projects and the container ID for Docker projects.
            switch (project)
            {
                case RecentIniDevOpsProject iniProject:
                    if (iniProject.DBFilePath.Contains(StringFilter, StringComparison.InvariantCultureIgnoreCase))
                        return true;
                    break;

                case RecentDockerDevOpsProject dockerProject:
                    if (dockerProject.ContainerID.Contains(StringFilter, StringComparison.InvariantCultureIgnoreCase))
                        return true;
                    break;
            }

            return false;
        }

        /// <summary>
        /// Replaces the list content with what storage returns, then sets the running flags before
        /// the refresh, so the view shows the container state from this load.
        /// </summary>
        private async Task LoadRecentDevOpsProjects()
        {
            var projects = await _LocalStorageService.GetRecentDevOpsProjects();
            _RecentDevOpsProjects.Clear();
            _RecentDevOpsProjects.AddRange(projects);

            // The flags are set on the same objects just added to the list, so the list sees them
            // without another copy.
            await CheckRunningContainers(projects);

            RecentDevOpsProjectsView?.Refresh();
        }
        /// <summary>
        /// Checks if in the given host projects the associated docker container is running
        /// </summary>
        private async Task CheckRunningContainers(List<RecentDevOpsProject> projects)
        {
            var dockerProjects = projects.OfType<RecentDockerDevOpsProject>();
            // Queries run one after another, one await per Docker project.
            foreach(var dockerProject in dockerProjects)
            {
                var containerID = dockerProject.ContainerID;

                var runningResult = await _DockerService.ContainerIsRunning(containerID);
                // An error result from the Docker service counts as not running, the same as a
                // stopped container.
                bool isRunning = runningResult.TryPickT0(out bool running, out _) && running;

                dockerProject.ContainerIsRunning = isRunning;
            }
        }
        #endregion


        #region Messages
        /// <summary>
        /// Messages may arrive on any thread, so the property changes are run through the
        /// dispatcher.
        /// </summary>
        private void HandleBusyMessage(object recipient, BusyMessage message)
        {
            void ChangeBusy()
            {
                SetBusy(message.IsBusy, message.Message);
                // The overlay offers cancelling only while the busy message carries a cancel action.
                AllowCancel = message.IsBusy && message.CanBeCancelled;
                // The action is kept only while busy and cancellable, so ending the busy state
                // also clears it.
                _BusyCancelAction = AllowCancel ? message.CancelAction : null;
            }

            _DispatcherService.Invoke(ChangeBusy);
        }

        /// <summary>
        /// Runs the cancel action of the current busy message, when the user cancels the overlay.
        /// </summary>
        public void CancelBusy() => _BusyCancelAction?.Invoke();

        /// <summary>
        /// Like busy messages, toasts are applied through the dispatcher because they may arrive
        /// from another thread.
        /// </summary>
        private void HandleToastMessage(object recipient, ToastMessage message)
        {
            void ShowMessage() => ShowToast(message.Show, message.Message);
            _DispatcherService.Invoke(ShowMessage);
        }

        /// <summary>
        /// Wraps the synchronous ShowToast so it fits the Task-returning branches of Match in
        /// TryGetContainerData.
        /// </summary>
        private async Task ShowToastAsync(bool show, string message = "")
        {
            ShowToast(show, message);
            await Task.CompletedTask;
        }

        /// <summary>
        /// Hiding with the default message also clears the text, so a stale toast is not shown next
        /// time.
        /// </summary>
        private void ShowToast(bool show, string message = "")
        {
            IsToastVisible = show;
            ToastMessage = message;
        }

        /// <summary>
        /// Calling with false and no message clears the busy text together with the flag.
        /// </summary>
        private void SetBusy(bool busyValue, string message = "")
        {
            IsCurrentlyBusy = busyValue;
            BusyMessage = message;
        }
        #endregion
    }

}
