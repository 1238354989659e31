using SiMon_Classes;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Tells which DataKonfigs are "safe to use" (hold no sensitive data such as passwords) and which
/// are "user created".
/// </summary>
public interface IDataKonfigVisibilityService
{
    bool IsDataKonfigSafe(clsDataKonfig dk);
    List<clsDataKonfig> GetSafeToUseDataKonfigs();
    bool IsDataKonfigUserCreated(clsDataKonfig dk);
    List<clsDataKonfig> GetUserCreatedDataKonfigs();
}
