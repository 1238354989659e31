using SiMon_Classes;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// A central handler for receiving (a potentially big number of) DataKonfig updates.
/// </summary>
public interface IDataKonfigPushService
{
    /// <summary>
    /// Sends a new value, generally a string, for the DataKonfig to the host.
    /// </summary>
    void PushDataKonfigValue(clsDataKonfig dataKonfig, object value);
    /// <summary>
    /// Sends a new value for the DataKonfig with this SName to the host.
    /// </summary>
    void PushDataKonfigValue(string dkSName, object value);
}
