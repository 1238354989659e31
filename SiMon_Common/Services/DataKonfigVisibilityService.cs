/*
 * Sorts the DataKonfig entries in the cache's NewDKCacheDictionary into those that may be used and
 * those created by users, judging each one only by its sName. Both list methods copy the
 * dictionary's values and filter them through the matching predicate. The two predicates share the
 * same name tests and differ only for names that start with "@": the use check admits those found
 * in a fixed allow set, while the user-created check rejects all of them. The two name sets are
 * static and are built once, when the type is first used.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services
{
    public class DataKonfigVisibilityService : IDataKonfigVisibilityService
    {
        private readonly clsCacheBase _Cache;

        public DataKonfigVisibilityService(clsCacheBase cache)
        {
            _Cache = cache;
        }

        public List<clsDataKonfig> GetSafeToUseDataKonfigs()
        {
            // The values are copied into a list before filtering, so the returned list is new and
            // its membership does not follow later changes to the dictionary; its order follows
            // the dictionary's enumeration.
            return _Cache.NewDKCacheDictionary
                .Select(x => x.Value)
                .ToList()
                .Where(x => IsDataKonfigSafe(x))
                .ToList();
        }

        /// <summary>
        /// A name starting with "xVV_" counts as safe here but unsafe in DataKonfigNameService.
        /// </summary>
        public bool IsDataKonfigSafe(clsDataKonfig dk)
        {
            if (dk is null)
            {
                return false;
            }

            string dksname = dk.sName;
            if (string.IsNullOrWhiteSpace(dksname))
            {
                return false;
            }

            // A name starting with "@" is decided by the allow set alone and skips the tests
            // below; for example "@Ticks" is safe, while any "@" name outside the set is not.
            if (IsStartingWithAtSign(dksname))
            {
                return IsSafeToUseSystemDKStartingWithAtSign(dksname);
            }

            // Set lookups match whole names and are case-sensitive, so "Push" is rejected but a
            // longer name such as "PushLog" passes on to the prefix tests.
            if (IsUnsafeToUseSystemDK(dksname))
            {
                return false;
            }

            if (IsPageConfigDK(dksname))
            {
                return false;
            }

            if (IsMacroOutputDK(dksname))
            {
                return false;
            }

            return true;
        }

        public List<clsDataKonfig> GetUserCreatedDataKonfigs()
        {
            return _Cache.NewDKCacheDictionary
                .Select(x => x.Value)
                .ToList()
                .Where(x => IsDataKonfigUserCreated(x))
                .ToList();
        }

        public bool IsDataKonfigUserCreated(clsDataKonfig dk)
        {
            if (dk is null)
            {
                return false;
            }

            string dksname = dk.sName;
            if (string.IsNullOrWhiteSpace(dksname))
            {
                return false;
            }

            // Unlike IsDataKonfigSafe, this rejects every "@" name, including those in the allow
            // set, so any entry that counts as user-created also counts as safe.
            if (IsStartingWithAtSign(dksname))
            {
                return false;
            }

            if (IsUnsafeToUseSystemDK(dksname))
            {
                return false;
            }

            if (IsPageConfigDK(dksname))
            {
                return false;
            }

            if (IsMacroOutputDK(dksname))
            {
                return false;
            }

            return true;
        }

        static bool IsStartingWithAtSign(string dksname)
        {
            return dksname.StartsWith("@");
        }

        static bool IsSafeToUseSystemDKStartingWithAtSign(string dksname)
        {
            return _SafeSystemDKsStartingWithAtSign.Contains(dksname);
        }

        static bool IsUnsafeToUseSystemDK(string dksname)
        {
            return _UnsafeSystemDKsNotStartingWithAtSign.Contains(dksname);
        }

        /// <summary>
        /// This is matched as a prefix, so any name beginning with it is excluded; the bare name
        /// without "_Page_" is caught by the unsafe set instead.
        /// </summary>
        private const string _PageConfigDKPrefix = "xNetMacroEditorConfig_Page_";

        static bool IsPageConfigDK(string dksname)
        {
            return dksname.StartsWith(_PageConfigDKPrefix);
        }

        private const string _MacroOutputDKPrefix = "xEDT_";

        static bool IsMacroOutputDK(string dksname)
        {
            return dksname.StartsWith(_MacroOutputDKPrefix);
        }

        static HashSet<string> InitSafeSystemDKs()
        {
            return
            [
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
            ];
        }

        static HashSet<string> InitUnsafeSystemDKs()
        {
            return
            [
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
            ];
        }

        /// <summary>
        /// Both sets are filled once by these static initialisers and are only read afterwards.
        /// </summary>
        static readonly HashSet<string> _SafeSystemDKsStartingWithAtSign = InitSafeSystemDKs();
        static readonly HashSet<string> _UnsafeSystemDKsNotStartingWithAtSign = InitUnsafeSystemDKs();

    }
}
