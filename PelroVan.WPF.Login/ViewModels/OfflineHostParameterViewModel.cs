/*
 * Abstract WPF view model that collects the settings for starting a host offline: database type,
 * connection fields for a configuration and a history database, the web endpoint, and debug
 * switches. Change hooks copy each configuration field to its history counterpart unless separate
 * databases are chosen, and fill in default ports when the database type changes. StartLocalHost
 * first asks the subclass whether the host may start. It then runs a background task that gathers
 * the settings, lets the subclass store them, and resets, configures and builds the host through
 * the builder in a fixed order. The unfinished task is published through the messenger, while the
 * helper methods send busy, toast and dialog notifications.
 */
#nullable disable
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMon_Host.Instance;
using PelroVan.WPF.Login.Messages;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Data;
using TestDBTypeEnum = PelroVan.WPF.Login.ViewModels.TestDBType;

namespace PelroVan.WPF.Login.ViewModels;

public abstract partial class OfflineHostParameterViewModel : ObservableObject, ICanNavigateBack
{
    /// <summary>
    /// Stores the injected services and builds a filtered default view over the database enum,
    /// which the view binds to for its type selection.
    /// </summary>
    protected OfflineHostParameterViewModel(ISimonDialogService dialogService,
        IMsSqlDockerDatabaseService msSqlDockerDatabaseService,
        IDBConnectionTest dBConnectionTest,
        IHostInstanceBuilder hostInstanceBuilder,
        IDBSettingsService iniFileService,
        ILocalStorageService localStorageService,
        IDispatcherService dispatcherService,
        IMessenger messenger)
    {
        _DialogService = dialogService;
        _MsSqlDockerDatabaseService = msSqlDockerDatabaseService;
        _DBConnectionTest = dBConnectionTest;
        _HostInstanceBuilder = hostInstanceBuilder;
        _IniFileService = iniFileService;
        _LocalStorageService = localStorageService;
        _DispatcherService = dispatcherService;
        _Messenger = messenger;

        // Lists every enumDBType value, but the filter below leaves only Firebird and MSSQL
        // selectable in the view.
        SupportedDatabaseTypes = CollectionViewSource.GetDefaultView(Enum.GetValues<enumDBType>());
        SupportedDatabaseTypes.Filter = x => x is enumDBType d && (d == enumDBType.firebird || d == enumDBType.sqlserver);
    }

    #region Constants

    private const string _HeaderSingleDatabaseConfigBlock1 = "Configuration for single database";
    private const string _HeaderSeparateDatabasesConfigBlock1 = "Configuration for configuration database";

    #endregion

    #region Services

    protected readonly ISimonDialogService _DialogService;
    protected readonly IMsSqlDockerDatabaseService _MsSqlDockerDatabaseService;
    protected readonly IDBConnectionTest _DBConnectionTest;
    protected readonly IHostInstanceBuilder _HostInstanceBuilder;
    protected readonly IDBSettingsService _IniFileService;
    protected readonly SiMon_Common.Interfaces.Services.ILocalStorageService _LocalStorageService;
    protected readonly IDispatcherService _DispatcherService;
    protected readonly IMessenger _Messenger;

    #endregion

    [ObservableProperty]
    private ICollectionView? _SupportedDatabaseTypes;

    [ObservableProperty]
    private OfflineDatabaseMode _DatabaseMode = OfflineDatabaseMode.Unset;

    [ObservableProperty]
    private bool _UseSeparateDatabases = false;

    /// <summary>
    /// Starts with the single-database header because UseSeparateDatabases starts as false;
    /// OnUseSeparateDatabasesChanged swaps it afterwards.
    /// </summary>
    [ObservableProperty]
    private string _HeaderConfigurationBlock1 = _HeaderSingleDatabaseConfigBlock1;

    [ObservableProperty]
    private string _HeaderConfigurationBlock2 = "Configuration for history-database";

    // use these properties so form can use them.

    [ObservableProperty]
    private string _WebIP = "localhost";

    [ObservableProperty]
    private int _WebPort = 42069;

    [ObservableProperty]
    private bool _Silent = true;

    [ObservableProperty]
    private string _PathToIniFile = string.Empty;

    [ObservableProperty]
    private clsIniOutput? _ParsedIniFile;

    [ObservableProperty]
    private enumDBType _DBType;

    [ObservableProperty]
    private string _DBCServer = "localhost";

    [ObservableProperty]
    private string _DBHServer = "localhost";

    [ObservableProperty]
    private string _DBCName = "simonc";

    [ObservableProperty]
    private string _DBHName = "simonh";

    [ObservableProperty]
    private string _DBCUser = "simon";

    [ObservableProperty]
    private string _DBHUser = "simon";

    [ObservableProperty]
    private string _DBCPassword = string.Empty;

    [ObservableProperty]
    private string _DBHPassword = string.Empty;

    /// <summary>
    /// Zero means no port chosen yet; OnDBTypeChanged fills in a default only while a port is still
    /// zero.
    /// </summary>
    [ObservableProperty]
    private int _DBCPort = 0;

    [ObservableProperty]
    private int _DBHPort = 0;

    [ObservableProperty]
    private bool _DebugConsole = true;
    [ObservableProperty]
    private bool _DebugMacros = false;
    [ObservableProperty]
    private bool _DebugTA = false;
    [ObservableProperty]
    private bool _DebugTAUDPRead = false;
    [ObservableProperty]
    private bool _DebugTAUDPWrite = false;
    [ObservableProperty]
    private bool _DebugTACGIRead = false;
    [ObservableProperty]
    private bool _DebugKNX = false;
    [ObservableProperty]
    private bool _DebugModbus = false;
    [ObservableProperty]
    private bool _DebugBeckhoff = false;
    [ObservableProperty]
    private bool _DebugBacnet = false;
    [ObservableProperty]
    private bool _DebugDBStack = false;

    /// <summary>
    /// Only writes a trace entry; the mode has no other effect in this class.
    /// </summary>
    partial void OnDatabaseModeChanged(OfflineDatabaseMode value)
    {
        Trace.TraceInformation($"Selected database-mode is now: {value}");
    }

    /// <summary>
    /// The toolkit calls this only when the value actually changes, so the header always matches
    /// the current flag.
    /// </summary>
    partial void OnUseSeparateDatabasesChanged(bool value)
    {
        if (value)
        {
            HeaderConfigurationBlock1 = _HeaderSeparateDatabasesConfigBlock1;
        }
        else
        {
            HeaderConfigurationBlock1 = _HeaderSingleDatabaseConfigBlock1;
        }
    }

    /// <summary>
    /// Example: with both ports at 0 and shared databases, choosing sqlserver sets DBCPort to 1433.
    /// OnDBCPortChanged copies that to DBHPort, so the second check finds a non-zero value and
    /// skips it. A port that was already set, such as 3050 from an earlier firebird choice, is kept
    /// when the type changes.
    /// </summary>
    partial void OnDBTypeChanged(enumDBType value)
    {
        if (DBCPort == 0)
            DBCPort = GetDefaultPort(value);

        if (DBHPort == 0)
            DBHPort = GetDefaultPort(value);
    }

    /// <summary>
    /// These hooks make the history fields follow the configuration fields while one database is
    /// shared. Turning UseSeparateDatabases off later does not copy the current values back; only
    /// the next change to a configuration field does.
    /// </summary>
    partial void OnDBCServerChanged(string value)
    {
        if (UseSeparateDatabases) return;
        DBHServer = value;
    }
    partial void OnDBCNameChanged(string value)
    {
        if (UseSeparateDatabases) return;
        DBHName = value;
    }
    partial void OnDBCUserChanged(string value)
    {
        if (UseSeparateDatabases) return;
        DBHUser = value;
    }
    partial void OnDBCPasswordChanged(string value)
    {
        if (UseSeparateDatabases) return;
        DBHPassword = value;
    }
    partial void OnDBCPortChanged(int value)
    {
        if (UseSeparateDatabases) return;
        DBHPort = value;
    }

    #region Command-Methods

    /// <summary>
    /// The payload parameter is ignored; a back message with a null argument is always sent.
    /// </summary>
    [RelayCommand]
    protected void NavigateBack(object? payload = null)
    {
        _Messenger.Send(new NavigateBackMessage(null));
    }

    [RelayCommand]
    protected async Task TestConnection(TestDBTypeEnum dbType)
    {
        // Starts as Error so that a dbType value handled by neither case ends in the 'unknown
        // reason' notification.
        OneOf<Success<DBConnectionTestParameter>, Error, Exception> connectionTestResult = new Error();
        switch (dbType)
        {
            case TestDBTypeEnum.BothOrConfig:
                // BothOrConfig tests the configuration fields, which also serve as the single
                // database when databases are shared.
                connectionTestResult = _DBConnectionTest.TestDBConnection(DBType, DBCServer, DBCName, DBCUser, DBCPassword);
                break;
            case TestDBTypeEnum.History:
                connectionTestResult = _DBConnectionTest.TestDBConnection(DBType, DBHServer, DBHName, DBHUser, DBHPassword);
                break;
        }

        // Each branch returns the notification task, and the chosen one is awaited, so the command
        // finishes after the dialog call.
        await connectionTestResult.Match(
            (success => _DialogService.SendNotification("Success", $"Connecting to database '{success.Value.DBLocationOrAlias}' was successful")),
            (error => _DialogService.SendNotification("Error", $"Connecting to database was not successful (unknown reason)")),
            (exception => _DialogService.SendNotification("Exception", $"Exception while trying to connect to database: {exception}"))
        );
    }

    [RelayCommand]
    protected async Task StartLocalHost()
    {
        // The subclass decides whether the start may go ahead; on false, nothing is gathered or
        // sent.
        if (await CheckIfHostCanBeStarted() == false) return;

        // Gathering settings and building the host run on the thread pool. Exceptions in this
        // block surface only to whoever awaits the task.
        Task<OfflineHostParameter> startupTask = Task.Run(async () =>
        {
            HostStartupSettings startUpSettings = GatherStartupSettings();
            clsIniOutput databaseSettings = await GatherDatabaseSettings();

            // Settings are stored before the builder is touched, so they are recorded even if
            // building the host later fails.
            await StoreSettingsAsRecentConnections(databaseSettings, startUpSettings);

            // setup host and its dependency-container
            await _HostInstanceBuilder.Reset();
            _HostInstanceBuilder.InitHostStartupSettings(startUpSettings);
            _HostInstanceBuilder.InitDatabaseSettings(databaseSettings);
            _HostInstanceBuilder.InitialiseServices();

            IHostInstance hostInstance = _HostInstanceBuilder.BuildHostInstance();

            return new OfflineHostParameter(hostInstance, startUpSettings, databaseSettings);
        });

        // The message carries the still-running task, so the receiver decides when to wait for the
        // finished OfflineHostParameter.
        _Messenger.Send(new HostInstanceHasBeenCreatedMessage(startupTask));

        // Only keeps the async signature; the command returns right after sending, without waiting
        // for the host.
        await Task.CompletedTask;
    }

    #endregion

    #region (Protected) Helper-Methods

    protected abstract Task<bool> CheckIfHostCanBeStarted();

    protected abstract Task<clsIniOutput> GatherDatabaseSettings();

    protected abstract Task StoreSettingsAsRecentConnections(clsIniOutput databaseSettings, HostStartupSettings startupSettings);

    /// <summary>
    /// Runs inside the Task.Run block, so it reads the bound properties from a thread-pool thread.
    /// GlobalDebugMode is 5 when DebugConsole is set and 1 otherwise.
    /// </summary>
    private HostStartupSettings GatherStartupSettings()
    {
        return new HostStartupSettings()
        {
            WebIP = WebIP,
            WebPort = WebPort.ToString(),
            Silent = Silent,
            GlobalDebugMode = DebugConsole ? 5 : 1,
            EnableLoggingCallbacks = true
        };
    }

    /// <summary>Gets a suggested port depending on <paramref name="value">the specific databases chosen</paramref>.</summary>
    protected static int GetDefaultPort(enumDBType value)
    {
        // Types without an entry map to 0, which OnDBTypeChanged treats as still unset.
        return value switch
        {
            enumDBType.firebird => 3050,
            enumDBType.sqlserver => 1433,
            _ => 0
        };
    }

    #endregion

    #region (Protected) UI-Interections

    /// <summary>
    /// The message is sent synchronously; the awaited completed task only gives the method an async
    /// shape.
    /// </summary>
    protected async Task ShowBusy(bool busy, string message = "")
    {
        _Messenger.Send(new BusyMessage(busy, message));

        await Task.CompletedTask;
    }

    /// <summary>
    /// The cancel action is attached before sending, so receivers see a message that can already be
    /// cancelled.
    /// </summary>
    protected async Task ShowBusy(bool busy, string message, Action cancelAction)
    {
        var busyMessage = new BusyMessage(busy, message);
        busyMessage.SetCancellable(cancelAction);

        _Messenger.Send(busyMessage);

        await Task.CompletedTask;
    }

    protected async Task ShowDaemonOfflineToast()
    {
        await ShowToast("Docker daemon is not running");
    }

    protected async Task ShowToast(string message)
    {
        _Messenger.Send(new ToastMessage(true, message));

        await Task.CompletedTask;
    }

    /// <summary>
    /// Unwraps the OneOf error wrapper and forwards its ErrorData.
    /// </summary>
    protected async Task ShowErrorNotification(string title, string message, Error<ErrorData> error)
    {
        await ShowErrorNotification(title, message, error.Value);
    }

    protected async Task ShowErrorNotification(string title, string message, ErrorData error)
    {
        // The message is shown as 'message: details', using the error's dialog text with its
        // argument set to true.
        await ShowNotification(title, $"{message}: {error.ToDialogString(true)}");
    }

    protected async Task ShowNotification(string title, string message)
    {
        // The notification is marshalled through the dispatcher. Because the async lambda is
        // passed as an Action, the awaited call ends when the lambda reaches its first await, not
        // when the notification completes.
        await _DispatcherService.InvokeAsync(new Action(async () => await _DialogService.SendNotification(title, message)));
    }

    #endregion
}
