using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace PelroVan.WPF.Login.Services;

/// <summary>
/// Reads database settings from a simon.ini or simon.jini file through the IniFileService.
/// </summary>
public class DBSettingsFileService : IDBSettingsService
{
    private readonly IIniFileService _IniFileService = new IniFileService();

    public bool ReadSettings(string filePath, ref clsIniOutput? result)
    {
        return _IniFileService.ReadIniFile(filePath, ref result);
    }
}
