/*
 * Runs the login screen's path to a database in a local SQL Server Docker container, either by
 * creating a new one or by adopting one that is already running. The start command pulls the
 * image, builds and starts a container from the bound settings, polls its health once a second and
 * runs the init script, then starts the local host. A separate command fills a list of running SQL
 * Server containers shown through a collection view; picking one copies its startup data into the
 * bound properties and starts the host the same way. The overridden hooks check that the active
 * container still runs, read its database settings and record it as a recent project.
 */
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using Docker.DotNet.Models;
using MahApps.Metro.IconPacks;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Services.Docker;
using PelroVan.WPF.Login.Messages;
using SiMon_Host.Instance;

namespace PelroVan.WPF.Login.ViewModels;

public partial class DockerDatabaseContainerViewModel : OfflineHostParameterViewModel
{
    public DockerDatabaseContainerViewModel(ISimonDialogService dialogService,
        IMsSqlDockerDatabaseService msSqlDockerDatabaseService, IDBConnectionTest dBConnectionTest,
        IHostInstanceBuilder hostInstanceBuilder, IDBSettingsService iniFileService, ILocalStorageService localStorageService,
        IDispatcherService dispatcherService, IMessenger messenger) :
        base(dialogService, msSqlDockerDatabaseService, dBConnectionTest, hostInstanceBuilder,
            iniFileService, localStorageService, dispatcherService, messenger)
    {
        // The desktop is only a default; this folder is mounted into a new container only when
        // MapHostDataFolder is set and the path is not blank.
        HostDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
        // The view wraps a plain List, which raises no change notifications, so every change to
        // the list must be followed by a Refresh of this view.
        ExistingDatabaseContainerView = CollectionViewSource.GetDefaultView(_ExistingDatabaseContainer);
    }

    [ObservableProperty]
    private ICollectionView _ExistingDatabaseContainerView;

    [ObservableProperty]
    private string _HostDataFolder = "";

    [ObservableProperty]
    private bool _MapHostDataFolder = false;

    [ObservableProperty]
    private bool _RemoveContainerAtShutdown = false;

    /// <summary>
    /// Handed to the container builder as the database port and overwritten by the port of an
    /// adopted container.
    /// </summary>
    [ObservableProperty]
    private int _ContainerPort = 1433;

    /// <summary>
    /// Handed to the builder as the SA password; replaced by the stored SA password when an
    /// existing container is picked.
    /// </summary>
    [ObservableProperty]
    private string _SAPassword = "AV3ryStr0ngPass!";

    /// <summary>
    /// These credentials are set on the service before a container is created; an empty or
    /// whitespace value stops the start with a toast.
    /// </summary>
    [ObservableProperty]
    private string _SimonDBUsername = "simon-db";

    [ObservableProperty]
    private string _SimonDBPassword = "simon-pw";

    [ObservableProperty]
    private string _SqlServerContainer = string.Empty;

    [ObservableProperty]
    private bool _SqlServerContainerWasStarted;

    /// <summary>
    /// True when the last lookup found at least one container; an error or an offline daemon leaves
    /// it false.
    /// </summary>
    [ObservableProperty]
    private bool _HasRunningContainers;

    [ObservableProperty]
    private bool _ShowRunningContainers;

    [ObservableProperty]
    private RunningContainerDisplayItem? _SelectedRunningContainer;

    private readonly List<RunningContainerDisplayItem> _ExistingDatabaseContainer = new();

    [RelayCommand]
    private async Task SetDockerDataDirectory()
    {
        var startupLocation = HostDataFolder;
        var result = _DialogService.SendDirectoryPathRequest(false, startupLocation);
        // Any outcome other than a chosen path leaves the folder as it was; only the first
        // returned path is used.
        if (!result.TryPickT0(out var paths, out _)) return;

        HostDataFolder = paths[0];
        await Task.CompletedTask;
    }

    [RelayCommand]
    private async Task StartDockerContainer()
    {
        try
        {
            await ShowBusy(true, "Initialising docker settings");
            await Task.Delay(1000);

            // The four setup steps run on a worker thread and pass false so the busy overlay stays
            // up between them. The first failing step returns false and skips the rest and the
            // local host.
            var setupSucceeded = await Task.Run(async () =>
            {
                var pullImageSuccess = await PullImage(false);
                if (!pullImageSuccess) return false;

                var result = await StartDatabaseContainer(false);
                if (!result.IsT0) return false;

                var healthy = await WaitForDatabaseHealthy();
                if (!healthy) return false;

                var initResult = await StartInitScript(false);
                return initResult.IsT0;
            });

            // Runs only when all four steps reported success.
            if (setupSucceeded) await StartLocalHost();
        }
        finally
        {
            // Hides the overlay on every exit, including the ones where the steps were told not to
            // hide it themselves.
            await ShowBusy(false, "");
        }
    }

    /// <summary>
    /// Polls the service until the health check returns its success case, with no limit on
    /// attempts; only the overlay's cancel ends early. If the third check succeeds, two one-second
    /// delays have run and the result is true; a cancel returns false.
    /// </summary>
    private async Task<bool> WaitForDatabaseHealthy()
    {
        var healthCheckSuccess = false;
        while (!healthCheckSuccess)
        {
            var healthCheck = await _MsSqlDockerDatabaseService.CheckHealth();
            if (healthCheck.IsT0)
            {
                healthCheckSuccess = true;
                // Ends the loop, since the condition is now false.
                continue;
            }

            // A new token source is made on each pass, so the cancel callback handed to the overlay
            // targets the current delay. It is not disposed: the overlay may still call it while
            // the next health check runs.
            var tokenSource = new CancellationTokenSource();
            var token = tokenSource.Token;
            await ShowBusy(true, "Waiting for database to get ready", () => tokenSource.Cancel());

            try
            {
                await Task.Delay(1000, token);
            }
            catch (TaskCanceledException)
            {
                // Returning false makes StartDockerContainer skip the init script and the host
                // start.
                await ShowToast("Cancelled");
                return false;
            }
        }

        return healthCheckSuccess;
    }

    [RelayCommand]
    private async Task TryToFindRunningContainers()
    {
        var runningContainerResult = await _MsSqlDockerDatabaseService.GetRunningMsSqlServerContainers();
        // On the error or daemon-offline case the out value stays null, which the list code below
        // depends on.
        runningContainerResult.TryPickT0(out var container, out _);

        await runningContainerResult.Match(_ => Task.CompletedTask,
            error => ShowErrorNotification("Error", "Error while trying to fetch running containers", error),
            daemonOffline => ShowDaemonOfflineToast());

        // The list is cleared even when the lookup failed, so a failed lookup shows no containers.
        _ExistingDatabaseContainer.Clear();
        if (container is not null)
            _ExistingDatabaseContainer.AddRange(container.Select(x => new RunningContainerDisplayItem(x.Value)));

        HasRunningContainers = _ExistingDatabaseContainer.Count > 0;
        ShowRunningContainers = false;

        // Marshalled to the UI thread because StartDatabaseContainer calls this command through
        // Task.Run.
        Application.Current.Dispatcher.Invoke(() => ExistingDatabaseContainerView?.Refresh());
    }

    [RelayCommand]
    private async Task SelectRunningContainer(RunningContainerDisplayItem? selectedItem)
    {
        // A null selection does nothing.
        if (selectedItem is null) return;

        var containerData = selectedItem.ContainerData;

        var startupData = containerData.StartupData;
        // The service is switched to this container before the bound properties are copied and the
        // host is started.
        await _MsSqlDockerDatabaseService.SelectContainerAsDBContainer(startupData);

        ContainerPort = startupData.ContainerPort;
        SimonDBUsername = startupData.Username;
        SimonDBPassword = startupData.Password;
        SAPassword = startupData.SAPassword;
        RemoveContainerAtShutdown = false;

        await StartLocalHost();
    }

    private async Task<bool> CheckIfContainerIsRunning()
    {
        // No toast here: without a started container the host start is simply refused.
        if (!_MsSqlDockerDatabaseService.ContainerHasBeenStarted) return false;

        var statusResult = await _MsSqlDockerDatabaseService.ContainerIsRunning();
        // A success result of false, or any non-success case, shows the toast and returns false;
        // only a success result of true passes.
        var containerExistsButIsNotRunning = statusResult.TryPickT0(out var running, out _) && !running;
        if (containerExistsButIsNotRunning || !statusResult.IsT0)
        {
            await ShowToast("Container is not running");
            return false;
        }

        return true;
    }

    /// <summary>
    /// Returns the service's result union so the caller can test the success case; with
    /// hideBusyAfterwards false the overlay stays visible for the next step.
    /// </summary>
    private async Task<StartContainerResult> StartDatabaseContainer(bool hideBusyAfterwards = true)
    {
        try
        {
            await ShowBusy(true, "Starting container");
            await Task.Delay(500);

            var username = SimonDBUsername;
            var password = SimonDBPassword;
            if (string.IsNullOrWhiteSpace(username) || string.IsNullOrWhiteSpace(password))
            {
                await ShowToast("Simon db username or password cannot be empty");
                return new ErrorData("Empty simon db password or username").AsError();
            }

            _MsSqlDockerDatabaseService.SetDBUserCredentials(username, password);

            var scriptDirectoryResult = _MsSqlDockerDatabaseService.CreateSqlScriptDirectory();
            // A failure to create the script directory is returned unchanged, and no container is
            // built.
            if (!scriptDirectoryResult.TryPickT0(out var tempDirectory, out var error))
            {
                return error;
            }

            var containerParameterBuilder = new DockerMsSqlServerDatabaseContainerBuilder();
            // The name is the prefix plus the first four characters of a new GUID, for example
            // "devops-mssql-3f2a", and the same string becomes the host name.
            var containerName = $"devops-mssql-{Guid.NewGuid().ToString().Substring(0, 4)}";
            containerParameterBuilder.SetContainerName(containerName);
            containerParameterBuilder.SetContainerHostName(containerName);


            containerParameterBuilder.AttachOutputs();
            containerParameterBuilder.RemoveContainerAtShutdown(RemoveContainerAtShutdown);
            containerParameterBuilder.SetScriptVolume(tempDirectory.Value);
            if (MapHostDataFolder && !string.IsNullOrWhiteSpace(HostDataFolder))
                containerParameterBuilder.SetDataVolume(HostDataFolder);

            containerParameterBuilder.SetDatabasePort(ContainerPort);
            containerParameterBuilder.SetSAPassword(SAPassword);

            var containerData = containerParameterBuilder.Build();
            var result = await _MsSqlDockerDatabaseService.CreateAndStartContainer(containerData);

            await result.Match(_ => ShowToast("Started container"),
                e => ShowErrorNotification("Error", "Failed to start container", e.Value),
                _ => ShowDaemonOfflineToast());

            // Reloads the container list so the new container appears, whatever the start result
            // was.
            await Task.Run(TryToFindRunningContainers);
            return result;
        }
        finally
        {
            if (hideBusyAfterwards) await ShowBusy(false, "");
        }
    }

    private async Task<bool> PullImage(bool hideBusyAfterwards = true)
    {
        try
        {
            await ShowBusy(true, "Start pulling image");
            // Listeners get a start message, one message per progress report, and a finish message
            // that is sent even when the pull failed.
            _ = _Messenger.Send(new StartingPullingDockerImageMessage());
            await Task.Delay(500);

            // Progress posts to the context current when it is made; inside StartDockerContainer's
            // Task.Run that is the thread pool.
            var progress = new Progress<JSONMessage>(x => _Messenger.Send(new PullingDockerImageMessage(x)));
            var result = await _MsSqlDockerDatabaseService.PullImage(progress);
            await result.Match(_ => Task.CompletedTask,
                error => ShowErrorNotification("Error", "Failed to pull image", error),
                _ => ShowDaemonOfflineToast());

            _ = _Messenger.Send(new FinishedPullingDockerImageMessage());
            await Task.Delay(500);

            // Only the success case counts; the error and offline cases have already been reported
            // above.
            return result.IsT0;
        }
        finally
        {
            if (hideBusyAfterwards) await ShowBusy(false, "");
        }
    }

    private async Task<DockerResult> StartInitScript(bool hideBusyAfterwards = true)
    {
        try
        {
            await ShowBusy(true, "Initialising container");
            await Task.Delay(500);
            var result = await _MsSqlDockerDatabaseService.RunInitScript();

            await result.Match(_ => ShowToast("Initialised container"),
                e => ShowErrorNotification("Error", "Failed to initialise container", e.Value),
                _ => ShowDaemonOfflineToast());

            // Returned unchanged; StartDockerContainer treats only the success case as a completed
            // setup.
            return result;
        }
        finally
        {
            if (hideBusyAfterwards) await ShowBusy(false, "");
        }
    }

    private async Task<clsIniOutput> GatherDatabaseSettingsFromDockerSettings()
    {
        var containerID = _MsSqlDockerDatabaseService.CurrentActiveContainerID;
        // The active container ID is passed as it is, with no null check here.
        var result = await _MsSqlDockerDatabaseService.GetDatabaseSettings(containerID);

        clsIniOutput? settings = null;
        // The success branch only captures the settings; the other two branches report the
        // problem.
        await result.Match(async success => { settings = success.Value; await Task.CompletedTask; },
            e => ShowErrorNotification("Error", "Failed to fetch settings", e.Value),
            _ => ShowDaemonOfflineToast());

        // On error or an offline daemon an empty clsIniOutput is returned instead of null.
        return settings is not null && result.IsT0 ? settings : new clsIniOutput();
    }

    protected override async Task<bool> CheckIfHostCanBeStarted()
    {
        // The host may start only when a container has been started and reports that it is
        // running.
        return await CheckIfContainerIsRunning();
    }

    protected override async Task<clsIniOutput> GatherDatabaseSettings()
    {
        return await GatherDatabaseSettingsFromDockerSettings();
    }

    protected override async Task StoreSettingsAsRecentConnections(clsIniOutput databaseSettings,
        HostStartupSettings startupSettings)
    {
        var activeContainerID = _MsSqlDockerDatabaseService.CurrentActiveContainerID;
        // Without an active container nothing is stored.
        if (activeContainerID is null) return;

        var recentItem = new RecentDockerDevOpsProject
        {
            ContainerID = activeContainerID,
            LastTimeOpened = DateTime.Now,
            StartupSettings = startupSettings,
        };

        // LastTimeOpened is local time, taken when the item is built just above.
        await _LocalStorageService.UpdateOrInsertRecentDevOpsProject(recentItem);
    }
}
