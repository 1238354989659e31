using SiMon_Classes;
using PelroVan.WPF.Interfaces.Services;
using PelroVan.WPF.Models;
using System;
using System.Net.Http;
using System.Reflection;
using System.Threading.Tasks;

namespace PelroVan.WPF.Services
{
    public class DefaultVersionNumberService : IVersionNumberService
    {
        #region Constants

        /// <summary>
        /// Placeholder {0} receives the product ID constant and {1} the network name. The network
        /// name is inserted unescaped, so characters that are special in URLs go into the query as
        /// they are.
        /// </summary>
        private const string _VersionUriFormat = "https://www.vendor.example/VersionSimon{0}.php?n={1}";

        private const string _ViewerVersionID = "Viewer";

        private const string _DevOpsVersionID = "DevOps";

        #endregion

        #region Fields

        private readonly ILogger _Logger;

        #endregion

        #region CTOR

        public DefaultVersionNumberService(ILogger logger)
        {
            _Logger = logger ?? throw new ArgumentNullException(nameof(logger));
        }
        #endregion

        /// <summary>
        /// Returns null if building the URI or the fetch pipeline throws; a failed fetch inside
        /// GetOnlineVersion still yields a VersionUpdate, with a null online version.
        /// </summary>
        public async Task<VersionUpdate?> CheckViewerUpdateAvailable(string networkName)
        {
            try
            {
                var uri = string.Format(_VersionUriFormat, _ViewerVersionID, networkName);
                var update = await GetUpdateData(new Uri(uri));
                return update;
            }
            catch (Exception ex)
            {
                _Logger.LogInfo("Failed to evaluate version number.");
                _Logger.LogError(ex);
            }
            return null;
        }

        public async Task<VersionUpdate?> CheckDevOpsUpdateAvailable(string networkName)
        {
            try
            {
                var uri = string.Format(_VersionUriFormat, _DevOpsVersionID, networkName);
                var update = await GetUpdateData(new Uri(uri));
                return update;
            }
            catch (Exception ex)
            {
                _Logger.LogInfo("Failed to evaluate version number.");
                _Logger.LogError(ex);
            }
            return null;
        }     

        /// <summary>
        /// Combines the online and local versions; the caller compares them through VersionUpdate.
        /// </summary>
        private async Task<VersionUpdate> GetUpdateData(Uri uri)
        {
            var onlineVersion = await GetOnlineVersion(uri);
            var localVersion = GetLocalAssemblyVersion();
            // This comparison is used only for the trace line; VersionUpdate receives both
            // versions, not this flag.
            bool update = localVersion < onlineVersion;
            System.Diagnostics.Trace.WriteLine($"Version check: local: {localVersion} < online: {onlineVersion} = {update}");
            return new VersionUpdate(localVersion, onlineVersion);
        }

        /// <summary>
        /// A new HttpClient is created per call and disposed at the end of the method.
        /// </summary>
        public async Task<Version?> GetOnlineVersion(Uri uri)
        {
            try
            {
                using HttpClient httpClient = new HttpClient();
                httpClient.DefaultRequestHeaders.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)");
                string contents = await httpClient.GetStringAsync(uri);
                return Version.Parse(contents);
            }
            catch (Exception ex)
            {
                _Logger.LogInfo("Failed to evaluate version number.");
                _Logger.LogError(ex);
            }
            return null;
        }

        public Version? GetLocalAssemblyVersion()
        {
            return Assembly.GetExecutingAssembly().GetName().Version;
        }

        public string? GetLocalAssemblyCompanyInfo()
        {
            object[] customCompanyAttr = Assembly.GetExecutingAssembly()?.GetCustomAttributes(typeof(AssemblyCompanyAttribute), inherit: true);
            if (customCompanyAttr != null && customCompanyAttr.Length != 0)
            {
                string str = ((AssemblyCompanyAttribute)customCompanyAttr[0]).Company;
                if (!string.IsNullOrWhiteSpace(str))
                {
                    return str;
                }
            }
            return null;
        }

        public string? GetLocalAssemblyCopyrightInfo()
        {
            object[] customCopyrightAttr = Assembly.GetExecutingAssembly()?.GetCustomAttributes(typeof(AssemblyCopyrightAttribute), inherit: true);
            if (customCopyrightAttr != null && customCopyrightAttr.Length != 0)
            {
                string str = ((AssemblyCopyrightAttribute)customCopyrightAttr[0]).Copyright;
                if (!string.IsNullOrWhiteSpace(str))
                {
                    return str;
                }
            }
            return null;
        }
    }
}
