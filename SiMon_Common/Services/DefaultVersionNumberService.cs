/*
 * Checks whether a newer build is published online by fetching a version string over HTTP and
 * comparing it with the version of the assembly containing this code. The two public checks differ
 * only in the identifier put into the URL, and both go through GetUpdateData to combine the online
 * and local versions. Failures along the way are logged and turned into a null result rather than
 * an exception, so callers must handle null.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;

namespace SiMon_Common.Services;

public class DefaultVersionNumberService : IVersionNumberService
{
    /// <summary>
    /// {0} takes the Viewer or DevOps identifier and {1} the network name, e.g. Viewer and "net1"
    /// give .../VersionSimonViewer.php?n=net1.
    /// </summary>
    private const string _VersionUriFormat = "https://updates.example/VersionSimon{0}.php?n={1}";
    private const string _ViewerVersionID = "Viewer";
    private const string _DevOpsVersionID = "DevOps";
    private readonly ILogger _Logger;

    public DefaultVersionNumberService(ILogger logger)
    {
        _Logger = logger ?? throw new ArgumentNullException(nameof(logger));
    }

    public async Task<VersionUpdate> CheckViewerUpdateAvailable(string networkName)
    {
        try
        {
            var requestedVersionUri = string.Format(_VersionUriFormat, _ViewerVersionID, networkName);
            var serviceUri = new Uri(requestedVersionUri);
            return await GetUpdateData(serviceUri);
        }
        catch (Exception ex)
        {
            _Logger.LogInfo("Failed to evaluate version number.");
            _Logger.LogError(ex);
        }

        // Reached only when building the URI or the check threw.
        return null;
    }

    public async Task<VersionUpdate> CheckDevOpsUpdateAvailable(string networkName)
    {
        try
        {
            var requestedVersionUri = string.Format(_VersionUriFormat, _DevOpsVersionID, networkName);
            var serviceUri = new Uri(requestedVersionUri);
            return await GetUpdateData(serviceUri);
        }
        catch (Exception ex)
        {
            _Logger.LogInfo("Failed to evaluate version number.");
            _Logger.LogError(ex);
        }

        return null;
    }

    private async Task<VersionUpdate> GetUpdateData(Uri uri)
    {
        var onlineVersion = await GetOnlineVersion(uri);
        var localVersion = GetLocalAssemblyVersion();

        // A failed download or parse leaves onlineVersion null, so no update object is built.
        if (onlineVersion is null || localVersion is null)
        {
            _Logger.LogDebug("Local or online version was null");
            return null;
        }

        // Version compares component by component numerically, so 1.9.0 < 1.10.0 is true; this
        // flag is only traced, since VersionUpdate receives both versions.
        var updateAvailable = localVersion < onlineVersion;

        System.Diagnostics.Trace.TraceInformation(
            $"Version check: local: {localVersion} < online: {onlineVersion} = {updateAvailable}");

        return new VersionUpdate(localVersion, onlineVersion);
    }


    public async Task<Version> GetOnlineVersion(Uri uri)
    {
        try
        {
            using var client = new HttpClient();

            client.DefaultRequestHeaders.Add("user-agent",
                "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)");

            var webversionString = await client.GetStringAsync(uri);


            return Version.Parse(webversionString);
        }
        catch (Exception ex)
        {
            _Logger.LogInfo("Failed to evaluate version number.");
            _Logger.LogError(ex);
        }

        return null;
    }

    public Version GetLocalAssemblyVersion()
    {
        // GetExecutingAssembly is the assembly holding this class, not necessarily the
        // application's entry assembly.
        return System.Reflection.Assembly.GetExecutingAssembly()
            .GetName()
            .Version;
    }

    public string GetLocalAssemblyCompanyInfo()
    {
        var attributes = System.Reflection.Assembly.GetExecutingAssembly()
            ?.GetCustomAttributes(typeof(System.Reflection.AssemblyCompanyAttribute), true);

        // Returns null when the attribute is missing or its value is blank.
        if (attributes is { Length: > 0 })
        {
            var companyName = ((System.Reflection.AssemblyCompanyAttribute) attributes[0]).Company;
            if (!string.IsNullOrWhiteSpace(companyName))
                return companyName;
        }

        return null;
    }

    public string GetLocalAssemblyCopyrightInfo()
    {
        var attributes = System.Reflection.Assembly.GetExecutingAssembly()
            ?.GetCustomAttributes(typeof(System.Reflection.AssemblyCopyrightAttribute), true);

        // Same null-on-missing-or-blank rule as the company lookup.
        if (attributes is { Length: > 0 })
        {
            var copyrightTitle = ((System.Reflection.AssemblyCopyrightAttribute) attributes[0]).Copyright;
            if (!string.IsNullOrWhiteSpace(copyrightTitle))
                return copyrightTitle;
        }

        return null;
    }
}
