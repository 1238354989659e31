/*
 * Decides which data-configuration entries from the cache may be shown, using fixed name rules. A
 * name fails if it is blank, if it matches an exact-name block list, or if it starts with a
 * page-config or macro-output prefix. An "@" name passes the safe check only when it is on a small
 * allow list. The user-created check applies the same rules but rejects every "@" name. Each
 * public list method copies the cache values and filters them with the matching predicate.
 */
using SiMon_Classes;
using PelroVan.WPF.Interfaces.Services;
using System;
using System.Collections.Generic;
using System.Linq;

namespace PelroVan.WPF.Services
{
    #region Implementation

    public class DataKonfigVisibilityService : IDataKonfigVisibilityService
    {
        #region Fields

        private static HashSet<string> _SafeSystemDKsStartingWithAtSign = InitSafeSystemDKs();

        private static HashSet<string> _UnsafeSystemDKsNotStartingWithAtSign = InitUnsafeSystemDKs();

        /// <summary>
        /// This prefix catches the per-page variants, such as "xNetMacroEditorConfig_Page_3", which
        /// the exact-name set does not match.
        /// </summary>
        private const string _PageConfigDKPrefix = "xNetMacroEditorConfig_Page_";

        private const string _MacroOutputDKPrefix = "xEDT_";

        private readonly clsCacheBase _Cache;

        #endregion

        #region CTOR

        public DataKonfigVisibilityService(clsCacheBase cache)
        {
            _Cache = cache;
        }

        #endregion

        /// <summary>
        /// Snapshots the dictionary values before filtering, so the result is a new list in
        /// dictionary enumeration order.
        /// </summary>
        public List<clsDataKonfig> GetSafeToUseDataKonfigs()
        {
            return _Cache.NewDKCacheDictionary.ToList().Select(x => x.Value).ToList()
                .Where(x => IsDataKonfigSafe(x)).ToList();
        }

        public bool IsDataKonfigSafe(clsDataKonfig dk)
        {
            #region Sanity Checks

            if (dk is null)
            {
                return false;
            }

            string? dksname = dk.sName;
            if (string.IsNullOrWhiteSpace(dksname))
            {
                return false;
            }
            #endregion

            #region System DataKonfigs - General Case
            // "@" names are decided here alone, so the later checks never see them; "@Jahr" is
            // safe, while "@Custom" is not.
            if (IsStartingWithAtSign(dksname))
            {
                return IsSafeToUseSystemDKStartingWithAtSign(dksname);
            }
            // This is an exact-name check: "Push" is rejected, but "Push2" falls through and
            // passes.
            if (IsUnsafeToUseSystemDK(dksname))
            {
                return false;
            }
            #endregion

            #region System DataKonfigs - Special Cases

            if (IsPageConfigDK(dksname))
            {
                return false;
            }

            if (IsMacroOutputDK(dksname))
            {
                return false;
            }

            #endregion

            // A name reaching this point is considered safe, for example "MyTemperature".
            return true;
        }

        public List<clsDataKonfig> GetUserCreatedDataKonfigs()
        {
            return _Cache.NewDKCacheDictionary.ToList().Select(x => x.Value).ToList()
                .Where(x => IsDataKonfigUserCreated(x)).ToList();
        }

        public bool IsDataKonfigUserCreated(clsDataKonfig dk)
        {
            #region Sanity Checks

            if (dk is null)
            {
                return false;
            }

            string? dksname = dk.sName;
            if (string.IsNullOrWhiteSpace(dksname))
            {
                return false;
            }

            #endregion

            #region System DataKonfigs - General Case

            if (IsStartingWithAtSign(dksname))
            {
                return false;
            }
            if (IsUnsafeToUseSystemDK(dksname))
            {
                return false;
            }

            #endregion

            #region System DataKonfigs - Special Cases

            if (IsPageConfigDK(dksname))
            {
                return false;
            }

            if (IsMacroOutputDK(dksname))
            {
                return false;
            }

            #endregion

            return true;
        }

        #region Private Functions

        private static bool IsStartingWithAtSign(string dksname)
        {
            return dksname.StartsWith("@");
        }

        private static bool IsSafeToUseSystemDKStartingWithAtSign(string dksname)
        {
            return _SafeSystemDKsStartingWithAtSign.Contains(dksname);
        }

        private static bool IsUnsafeToUseSystemDK(string dksname)
        {
            return _UnsafeSystemDKsNotStartingWithAtSign.Contains(dksname);
        }

        private static bool IsPageConfigDK(string dksname)
        {
            return dksname.StartsWith(_PageConfigDKPrefix);
        }

        private static bool IsMacroOutputDK(string dksname)
        {
            return dksname.StartsWith(_MacroOutputDKPrefix);
        }
        
        private static HashSet<string> InitSafeSystemDKs()
        {
            return  new HashSet<string>()
            {
                "@DateTime",
                "@Jahr",
                "@Monat",
                "@Tag",
                "@Stunde",
                "@Minute",
                "@Sekunde",
                "@100Ms",
                "@Datum",
                "@UhrzeitSekunde",
                "@Ticks",
                "@TicksMinuten",
                "@OnStartUp",
                "@OnStartUp+10",
                "@OnStartUp+30",
                "@OnStartUp+60",
                "@OnStartUp+300"
            };
        }

        /// <summary>
        /// Exact names that fail both checks; prefixed families are handled by IsPageConfigDK and
        /// IsMacroOutputDK instead.
        /// </summary>
        private static HashSet<string> InitUnsafeSystemDKs()
        {
            return new HashSet<string>()
            {
                "Push",
                "FehlerFormel",
                "FehlerMacro",
                "FehlerRegel",
                "xSmartGrid",
                "xNetCommandLineExecute",
                "xNetSqlExecute",
                "xNetMacroEditorConfig",
                "xNetPackageManagerConfig",
                "xNetStartUpLog",
                "xNetPushHostLogs",
                "xNetMacroEditorPages"
            };
        }
        #endregion
    }
    #endregion
}
