/*
 * Lets the user choose between an online login and an offline host, then closes with the choice in
 * DialogResult plus either OnlineLoginAttemptResult or OfflineHostStartupParameterTask. On Loaded
 * it builds its own service provider, registers message handlers and shows the selection view
 * model. After that, screen changes come from messages that view models send through the shared
 * IMessenger. SwitchViewModel swaps CurrentContent and keeps a back stack for screens that can
 * navigate back. Docker image pull progress is summed in a semaphore-guarded dictionary and
 * reported as busy messages.
 */
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.Controls;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using PelroVan.WPF.Extensions;
using PelroVan.WPF.Interfaces.Services;
using PelroVan.WPF.Login.Enums;
using PelroVan.WPF.Login.Messages;
using PelroVan.WPF.Login.ViewModels;
using PelroVan.WPF.Services;
using SiMon_Common.Interfaces;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Models;
using SiMon_Common.Services;
using SiMon_Common.Services.Docker;
using SiMon_Host.Instance;
using SiMon_Classes;
using PelroVan.WPF.Login.Services;
using SiMon_Common.Utility;

namespace PelroVan.WPF.Login;
/// <summary>
/// Interaction logic for OnlineOrOfflineSelectionWindow.xaml
/// </summary>
[INotifyPropertyChanged]
public partial class OnlineOrOfflineSelectionWindow : MetroWindow
{
    /// <summary>
    /// Caller's container; only the Docker database service, host instance builder and
    /// configuration are taken from it.
    /// </summary>
    private readonly IServiceProvider _ExistingServices;
    /// <summary>
    /// Null until Loaded has built it; RegisterMessageHandler and SwitchViewModel return early
    /// while it is null.
    /// </summary>
    private IServiceProvider? _ServiceProvider;
    private IMessenger? _Messenger;
    /// <summary>
    /// Screens to return to; HandleNavigateBack restores the last entry.
    /// </summary>
    private readonly List<ObservableObject> _BackNavigationStack = [];
    /// <summary>
    /// Maps a progress event's total byte count to its latest current byte count, so a repeated
    /// total overwrites its earlier value instead of adding to it.
    /// </summary>
    private readonly Dictionary<long, long> _DockerImagePullStatus = [];
    
    /// <summary>
    /// Single-slot gate so only one progress handler reads or writes the pull status dictionary at
    /// a time.
    /// </summary>
    private readonly SemaphoreSlim _DockerStatusSemaphore = new(1, 1);

    /// <summary>
    /// Stays Cancelled if the window is closed before any Close path sets a result.
    /// </summary>
    [ObservableProperty] private OnlineOrOfflineResult _DialogResult = OnlineOrOfflineResult.Cancelled;

    [ObservableProperty] private Task<OfflineHostParameter> _OfflineHostStartupParameterTask;
    
    
    [ObservableProperty] private UserLoginAttemptMessage _OnlineLoginAttemptResult;

    [ObservableProperty] private ObservableObject _CurrentContent;
    /// <summary>
    /// The culture is set before InitializeComponent so the window language and resource culture
    /// are in place when the XAML loads.
    /// </summary>
    public OnlineOrOfflineSelectionWindow(
        IServiceProvider existingServices,
        ImageSource? iconSource = null,
        CultureInfo? initCulture = null)
    {
        _ExistingServices = existingServices;

        SetCulture(initCulture);
        
        InitializeComponent();

        this.SetRoundedCorners();

        // A supplied icon replaces the window icon, and the title bar then hides it.
        if (iconSource != null)
        {
            Icon = iconSource;
            ShowIconOnTitleBar = false;
        }

        Loaded += OnlineOrOfflineSelectionWindow_Loaded;
    }

    private async void OnlineOrOfflineSelectionWindow_Loaded(object sender, RoutedEventArgs e)
    {
        // The provider must exist before handlers are registered and view models are resolved.
        _ServiceProvider = await BuildServiceProvider();
        // Registered before the reload below, so messages sent while data loads reach this window.
        RegisterMessageHandler();

        var loginAttemptViewModel = _ServiceProvider.GetRequiredService<OnlineOrOfflineSelectionViewModel>();
        // The window shows the busy and toast state of the selection view model over every screen.
        DataContext = loginAttemptViewModel;
        // Set directly, bypassing SwitchViewModel, so the first screen never enters the back
        // stack.
        CurrentContent = loginAttemptViewModel;
        await loginAttemptViewModel.ReloadDataCommand.ExecuteAsync(null);
    }

    private void RegisterMessageHandler()
    {
        if (_ServiceProvider == null)
            return;
        _Messenger = _ServiceProvider.GetRequiredService<IMessenger>();
        if (_Messenger == null)
            return;
        // Each handler is tied to this window as recipient; the messenger is the
        // WeakReferenceMessenger registered in BuildServiceProvider.
        _Messenger.Register<HostInstanceHasBeenCreatedMessage>(this, HandleHostInstanceHasBeenCreatedMessage);
        _Messenger.Register<HostModeHasBeenSelectedMessage>(this, HandleHostModeHasBeenSelectedMessage);
        _Messenger.Register<HostOfflineModeHasBeenSelectedMessage>(this, HandleHostOfflineModeHasBeenSelectedMessage);
        _Messenger.Register<SiMon_Common.Messages.HostOnlineProfileHasBeenSelectedMessage>(this, HandleHostOnlineProfileHasBeenSelectedMessage);
        _Messenger.Register<NavigateBackMessage>(this, HandleNavigateBackMessage);
        _Messenger.Register<StartingPullingDockerImageMessage>(this, HandleStartingPullingDockerImageMessage);
        _Messenger.Register<PullingDockerImageMessage>(this, HandlePullingDockerImageMessage);
        _Messenger.Register<FinishedPullingDockerImageMessage>(this, HandleFinishedPullingDockerImageMessage);
    }

    /// <summary>
    /// Builds a fresh container for this window. The view models are singletons, so going back
    /// shows the same instance with its state.
    /// </summary>
    private async Task<IServiceProvider> BuildServiceProvider()
    {
        var collection = new ServiceCollection();

        collection.AddSingleton<IHostWindowService>(new HostWindowService(this));
        collection.AddSingleton<IMessenger, WeakReferenceMessenger>();
        collection.AddSingleton<IDispatcherService, WindowsDispatcherService>();
        collection.AddSingleton<ICredentialHandler, WindowsCredentialHandler>();
        collection.AddSingleton<ICredentialService, DefaultCredentialService>();
        collection.AddSingleton<ILocalStorageService, DefaultLocalStorageService>();
        collection.AddSingleton<IDBSettingsService, DBSettingsFileService>();
        collection.AddSingleton<ISimonDialogService, MetroDialogService>();
        collection.AddSingleton<IDBConnectionTest, DBConnectionTest>();
        collection.AddSingleton<IDockerService, DockerService>();
        collection.AddSingleton<IMsSqlDockerDatabaseService>(_ExistingServices.GetRequiredService<IMsSqlDockerDatabaseService>());
        collection.AddSingleton<IHostInstanceBuilder>(_ExistingServices.GetRequiredService<IHostInstanceBuilder>());
        
        // View models
        collection.AddSingleton<OnlineOrOfflineSelectionViewModel>();
        collection.AddSingleton<SelectOnlineProfileViewModel>();
        collection.AddSingleton<SelectOfflineModeViewModel>();
        collection.AddSingleton<DockerDatabaseContainerViewModel>();
        collection.AddSingleton<LocalDBServiceViewModel>();
        
        // Falls back to an empty configuration when the caller's container has none.
        var maybeConfiguration = _ExistingServices.GetService<IConfiguration>() ?? MemoryConfiguration.EmptyConfiguration();


        collection.AddSingleton(maybeConfiguration);
        
        var provider = collection.BuildServiceProvider();

        
        // Needed in the dialog service
        if (provider.GetRequiredService<ISimonDialogService>() is MetroDialogService exServices)
        {
            // The dialog service must be bound to this window before any view model shows a
            // dialog.
            await exServices.Init(this, true);
        }

        return provider;
    }
    
    private void HandleStartingPullingDockerImageMessage(object recipient, StartingPullingDockerImageMessage message)
    {
        // Starting a new pull drops totals left from an earlier one.
        _DockerImagePullStatus.Clear();
    }

    private void HandlePullingDockerImageMessage(object recipient, PullingDockerImageMessage message)
    {
        Trace.TraceInformation(message.Message.ToString());

        // With no progress data the busy text stays the plain "Pulling image..".
        var status = message.Message.Progress;
        string finalMsg = "Pulling image..";
        
        try
        {
            _DockerStatusSemaphore.Wait();
            if (status != null)
            {
                var lastBytes = status.Current;
                var totalBytes = status.Total;

                // Example: events (current 5 MiB, total 10 MiB) and (current 4 MiB, total 20 MiB)
                // give 9 MiB of 30 MiB, reported as "9/30 mb".
                _DockerImagePullStatus[totalBytes] = lastBytes;
                var totalDownloaded = _DockerImagePullStatus.Values.Sum();
                var totalSize = _DockerImagePullStatus.Keys.Sum();

                var done = BytesToMebibytes(totalDownloaded);
                var expected = BytesToMebibytes(totalSize);
                
                finalMsg = $"Pulling image, status: {done}/{expected} mb";
            }
        }
        finally
        {
            _DockerStatusSemaphore.Release();
        }

        // Sent after the semaphore is released, so busy handlers do not run while the gate is
        // held.
        _Messenger?.Send(new BusyMessage(true, finalMsg, false, ""));
    }

    /// <summary>
    /// Multiplies by 2^-20 and rounds to two decimals, e.g. 1572864 bytes gives 1.5. ToString
    /// follows the current culture, so the decimal separator matches the culture set in SetCulture.
    /// </summary>
    private static string BytesToMebibytes(long bytes) => 
        Math.Round(bytes * Math.Pow(2, -20), 2).ToString();

    private void HandleFinishedPullingDockerImageMessage(object recipient, FinishedPullingDockerImageMessage message)
    {
        // Only updates the busy text; the busy state stays on.
        _Messenger?.Send(new BusyMessage(true, "Finished pulling image", false, ""));
    }

    private void HandleHostOnlineProfileHasBeenSelectedMessage(object recipient, SiMon_Common.Messages.HostOnlineProfileHasBeenSelectedMessage message)
    {
        CloseWindowAfterSelectingOnlineMode(message.LoginAttempt);
    }

    private void HandleHostOfflineModeHasBeenSelectedMessage(object recipient, HostOfflineModeHasBeenSelectedMessage message)
    {
        // Unknown leaves the current screen unchanged.
        switch (message.Mode)
        {
            case HostOfflineModeSelection.Unknown:
                break;
            case HostOfflineModeSelection.ExistingDatabase:
                SwitchViewModel<LocalDBServiceViewModel>();
                break;
            case HostOfflineModeSelection.Docker:
                SwitchViewModel<DockerDatabaseContainerViewModel>();
                break;
        }
    }

    private void HandleHostModeHasBeenSelectedMessage(object recipient, HostModeHasBeenSelectedMessage message)
    {
        switch (message.Mode)
        {
            // Cancelled is treated the same as Online.
            case OnlineOrOfflineResult.Cancelled:
            case OnlineOrOfflineResult.Online:
                SwitchViewModel<SelectOnlineProfileViewModel>();
                break;
            case OnlineOrOfflineResult.Offline:
                // A startup task means the offline host is already chosen, so the window closes;
                // without one the user picks the offline mode next.
                if (message.StartupTask != null)
                {
                    CloseWindowAfterSelectingOfflineMode(message.StartupTask);
                }
                else
                {
                    SwitchViewModel<SelectOfflineModeViewModel>();
                }
                break;
        }
    }

    private void HandleHostInstanceHasBeenCreatedMessage(object recipient, HostInstanceHasBeenCreatedMessage message)
    {
        // Host creation ends the dialog as an offline result carrying the creator's startup task.
        CloseWindowAfterSelectingOfflineMode(message.StartupParameterTask);
    }

    private void CloseWindowAfterSelectingOnlineMode(UserLoginAttemptMessage loginAttempt)
    {
        // The result fields are set before Close so the owner can read them once the window has
        // closed.
        OnlineLoginAttemptResult = loginAttempt;
        DialogResult = OnlineOrOfflineResult.Online;
        Close();
    }
    
    private void CloseWindowAfterSelectingOfflineMode(Task<OfflineHostParameter>? startupTask = null)
    {
        // A null task keeps any previously stored startup task.
        if (startupTask != null)
            OfflineHostStartupParameterTask = startupTask;
        DialogResult = OnlineOrOfflineResult.Offline;
        Close();
    }
    
    /// <summary>
    /// Resolves the singleton view model and shows it. Returns null without changing the screen
    /// when the provider is not built yet.
    /// </summary>
    private T? SwitchViewModel<T>() where T : ObservableObject
    {
        if(_ServiceProvider == null)
            return null;
        
        var viewModel = _ServiceProvider.GetRequiredService<T>();

        if (CurrentContent == null)
        {
            _BackNavigationStack.Clear();
        }
        else if (viewModel is ICanNavigateBack)
        {
            _BackNavigationStack.Add(CurrentContent);
        }
        else
        {
            _BackNavigationStack.Clear();
        }
                    
        CurrentContent = viewModel;

        return viewModel;
    }
    private void HandleNavigateBackMessage(object sender, NavigateBackMessage e)
    {
        HandleNavigateBack();
    }
    private void HandleNavigateBack()
    {
        // Back with an empty stack does nothing.
        if (_BackNavigationStack.Count == 0)
            return;

        // Pops the last pushed screen, so repeated backs retrace the pushes in reverse.
        CurrentContent = _BackNavigationStack[^1];
        _BackNavigationStack.RemoveAt(_BackNavigationStack.Count - 1);
    }
    
    /// <summary>
    /// Cancel on the busy overlay goes to the selection view model, which is the DataContext for
    /// every screen.
    /// </summary>
    private void BusyControl_Cancelled(object? sender, EventArgs e)
        => (DataContext as OnlineOrOfflineSelectionViewModel)?.CancelBusy();

    private void Window_Closed(object sender, EventArgs e)
    {
    }

    private void SetCulture(CultureInfo? initCulture)
    {
        // Without an explicit culture the current one is kept and applied to all three targets
        // below.
        var culture = initCulture ?? CultureInfo.CurrentCulture;
        ILocalisationService.SetThreadCulture(culture);
        // The WPF Language drives culture-aware formatting in the window's bindings.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(culture.Name);
        SiMon_Languages.Resources.Culture = culture;
    }
}
