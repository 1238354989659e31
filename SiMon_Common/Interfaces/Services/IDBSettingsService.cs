using SiMon_Classes;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Reads database settings from a settings file (simon.ini or simon.jini).
/// </summary>
public interface IDBSettingsService
{
    bool ReadSettings(string filePath, ref clsIniOutput? result);
}
