using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services;

public interface IVersionNumberService
{
    Task<VersionUpdate?> CheckViewerUpdateAvailable(string networkName);
    Task<VersionUpdate?> CheckDevOpsUpdateAvailable(string networkName);
    Task<Version?> GetOnlineVersion(Uri uri);
    Version? GetLocalAssemblyVersion();
    string? GetLocalAssemblyCompanyInfo();
    string? GetLocalAssemblyCopyrightInfo();
}
