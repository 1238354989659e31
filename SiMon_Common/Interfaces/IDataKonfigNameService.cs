using SiMon_Classes;

namespace SiMon_Common.Interfaces;

/// <summary>
/// Sorts the cached DataKonfigs by their names: safe or unsafe to show, made by users or by the
/// system, triggers and page configurations, and which ones are pushed at a debug level.
/// </summary>
public interface IDataKonfigNameService
{
    List<clsDataKonfig> GetUnsafeDataKonfigs();
    List<clsDataKonfig> GetSafeDataKonfigs();
    List<clsDataKonfig> GetUserCreatedDataKonfigs();
    List<clsDataKonfig> GetSystemCreatedDataKonfigs();
    List<clsDataKonfig> GetTriggerDKs();
    List<clsDataKonfig> GetPageConfigDKs();
    bool IsDataKonfigUnsafe(clsDataKonfig dk);
    bool IsDataKonfigSafe(clsDataKonfig dk);
    bool IsDataKonfigUserCreated(clsDataKonfig dk);
    bool IsDataKonfigSystemCreated(clsDataKonfig dk);
    bool IsDataKonfigTriggerDK(clsDataKonfig dk);
    bool ShouldDataKonfigBePushed(clsDataKonfig dk, int debugLevel);
    bool ShouldDataKonfigBePushed(string dksname, int debugLevel);
}
