/*
 * Lets the user fill in database connection settings by hand or load them from an ini file, and
 * supplies the overrides that the base view model declares. LoadIniFile copies the file's values
 * into the bound inputs and remembers the file path. GatherDatabaseSettingsFromInputs later builds
 * the settings from those inputs and records that path as their origin.
 * StoreSettingsAsRecentConnections saves a recent entry only when such an origin path exists.
 */
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;

namespace PelroVan.WPF.Login.ViewModels;

public partial class LocalDBServiceViewModel : OfflineHostParameterViewModel
{
    public LocalDBServiceViewModel(
        ISimonDialogService dialogService,
        IMsSqlDockerDatabaseService msSqlDockerDatabaseService,
        IDBConnectionTest dBConnectionTest,
        SiMon_Host.Instance.IHostInstanceBuilder hostInstanceBuilder,
        IDBSettingsService iniFileService,
        ILocalStorageService localStorageService,
        IDispatcherService dispatcherService,
        CommunityToolkit.Mvvm.Messaging.IMessenger messenger)
        : base(dialogService, msSqlDockerDatabaseService, dBConnectionTest, hostInstanceBuilder, iniFileService, localStorageService, dispatcherService, messenger)
    {
    }

    /// <summary>
    /// No precondition is checked here, so the startup check always succeeds.
    /// </summary>
    protected override async Task<bool> CheckIfHostCanBeStarted()
    {
        await Task.CompletedTask;
        return true;
    }

    /// <summary>
    /// The settings come straight from the bound fields; awaiting a completed task only fits the
    /// async signature.
    /// </summary>
    protected override async Task<clsIniOutput> GatherDatabaseSettings()
    {
        await Task.CompletedTask;
        return GatherDatabaseSettingsFromInputs();
    }

    [RelayCommand]
    private async Task LoadIniFile()
    {
        var dialogResult = _DialogService.SendFilePathRequest("Ini (*.ini)|*.ini|Jini (*.jini)|*.jini|All files (*.*)|*.*");
        // Nothing changes unless the dialog result is its first alternative and holds at least one
        // path. Only the first path is used.
        if (!dialogResult.TryPickT0(out var results, out var _)) return;
        if (results.Count < 1) return;

        var resultPath = results[0];
        // If the read fails or yields null, every input keeps its current value.
        if (!TryParsingFromFile(resultPath, out var result) || result == null) return;

        ParsedIniFile = result;
        PathToIniFile = resultPath;
        // The file supplies separate C and H values, so separate databases are switched on before
        // those values are copied in.
        UseSeparateDatabases = true;

        DBCServer = result.GLOBAL.DBServerC;
        DBHServer = result.GLOBAL.DBServerH;
        DBCUser = result.GLOBAL.DBUserC;
        DBHUser = result.GLOBAL.DBUserH;
        DBCPassword = result.GLOBAL.DBPassC;
        DBHPassword = result.GLOBAL.DBPassH;
        DBCName = result.GLOBAL.DBNameC;
        DBHName = result.GLOBAL.DBNameH;
        // Ports are not read from the file, so DBCPort and DBHPort keep whatever they held before.
        DBType = result.GLOBAL.DBType;

        await Task.CompletedTask;
    }

    /// <summary>
    /// result starts as null because ReadSettings takes it by ref. The bool that ReadSettings
    /// returns is passed on as the success flag.
    /// </summary>
    private bool TryParsingFromFile(string filePath, out clsIniOutput? result)
    {
        result = null;
        return _IniFileService.ReadSettings(filePath, ref result);
    }

    /// <summary>
    /// Builds the <see cref="clsIniOutput"/> from the database connection inputs.
    /// </summary>
    private clsIniOutput GatherDatabaseSettingsFromInputs()
    {
        var iniData = new clsIniOutputData
        {
            DBType = DBType,

            DBNameC = DBCName,
            DBNameH = DBHName,

            DBServerC = DBCServer,
            DBServerH = DBHServer,

            DBPassC = DBCPassword,
            DBPassH = DBHPassword,

            DBUserC = DBCUser,
            DBUserH = DBHUser,
        };

        // For MSSQLServer the port is appended to the server with a comma, e.g. server "localhost"
        // and port 1433 give "localhost,1433", as the Docker container's settings name it.
        if (DBType == enumDBType.sqlserver)
        {
            iniData.DBServerC = $"{iniData.DBServerC},{DBCPort.ToString()}";
            iniData.DBServerH = $"{iniData.DBServerH},{DBHPort.ToString()}";
        }
        var result = new clsIniOutput(iniData);

        // Origin is set only after a file was loaded. This decides whether
        // StoreSettingsAsRecentConnections saves anything.
        if (!string.IsNullOrWhiteSpace(PathToIniFile))
        {
            result.OriginFilePath = PathToIniFile;
            result.OriginType = IniFileOrigin.File;
        }

        return result;
    }

    protected override async Task StoreSettingsAsRecentConnections(clsIniOutput databaseSettings, HostStartupSettings startupSettings)
    {
        var iniPath = databaseSettings.OriginFilePath;

        // Settings entered by hand have no origin path, so no recent entry is written for them.
        if (string.IsNullOrWhiteSpace(iniPath)) return;

        // LastTimeOpened is stored in local time, not UTC.
        var recentItem = new RecentIniDevOpsProject
        {
            DBFilePath = iniPath,
            LastTimeOpened = DateTime.Now,
            StartupSettings = startupSettings
        };

        await _LocalStorageService.UpdateOrInsertRecentDevOpsProject(recentItem);
    }
}
