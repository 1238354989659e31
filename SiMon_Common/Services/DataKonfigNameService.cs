/*
 * Sorts the cached data configurations by their sName into categories: safe or unsafe to use,
 * user- or system-created, trigger and page-config. It also decides which names may be pushed at a
 * given debug level. Each public list getter filters the cache values through one of the Is*
 * predicates, which reject a null configuration or a blank name before checking prefixes and fixed
 * name sets. The name sets and the debug-level table are static and built once by static
 * initializers, so every instance shares them and only reads them.
 */
using Newtonsoft.Json;
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Services
{
    public class DataKonfigNameService : IDataKonfigNameService
    {

        private readonly clsCacheBase _Cache;

        public DataKonfigNameService(clsCacheBase cache)
        {
            _Cache = cache;   
        }

        /// <summary>
        /// Each getter copies the cache's values into a list before filtering, so the result is a
        /// snapshot that later cache changes do not alter.
        /// </summary>
        public List<clsDataKonfig> GetUnsafeDataKonfigs()
        {
            return _Cache.NewDKCacheDictionary
                .Select(x=> x.Value)
                .ToList()
                .Where(x=>IsDataKonfigUnsafe(x))
                .ToList();
        }

        public List<clsDataKonfig> GetSafeDataKonfigs()
        {
            return _Cache.NewDKCacheDictionary
                .Select(x => x.Value)
                .ToList()
                .Where(x => IsDataKonfigSafe(x))
                .ToList();
        }

        public List<clsDataKonfig> GetUserCreatedDataKonfigs()
        {
            return _Cache.NewDKCacheDictionary
                .Select(x => x.Value)
                .ToList()
                .Where(x => IsDataKonfigUserCreated(x))
                .ToList();
        }

        public List<clsDataKonfig> GetSystemCreatedDataKonfigs()
        {
            return _Cache.NewDKCacheDictionary
                .Select(x => x.Value)
                .ToList()
                .Where(x => IsDataKonfigSystemCreated(x))
                .ToList();
        }

        public List<clsDataKonfig> GetTriggerDKs()
        {
            return _Cache.NewDKCacheDictionary
                .Select(x => x.Value)
                .ToList()
                .Where(x => IsDataKonfigTriggerDK(x))
                .ToList();
        }

        /// <summary>
        /// The null checks are inlined here because IsPageConfigDK takes a bare name and has no
        /// guard of its own; a null entry or null name is skipped.
        /// </summary>
        public List<clsDataKonfig> GetPageConfigDKs()
        {
            return _Cache.NewDKCacheDictionary
                .Select(x => x.Value)
                .ToList()
                .Where(x => x?.sName is not null && IsPageConfigDK(x.sName))
                .ToList();
        }

        public bool IsDataKonfigUnsafe(clsDataKonfig dk)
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

            if (IsStartingWithAtSign(dksname))
            {
                return !IsSafeToUseSystemDKStartingWithAtSign(dksname);
            }

            if (IsUnsafeToUseSystemDK(dksname))
            {
                return true;
            }

            if (IsPageConfigDK(dksname))
            {
                return true;
            }

            if (IsMacroOutputDK(dksname))
            {
                return true;
            }

            if (IsValueViewerConfigDK(dksname))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Mirrors IsDataKonfigUnsafe step for step with inverted results, so for any non-blank
        /// name exactly one of the two returns true; a new rule has to go into both.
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

            if (IsStartingWithAtSign(dksname))
            {
                return IsSafeToUseSystemDKStartingWithAtSign(dksname);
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

            if (IsValueViewerConfigDK(dksname))
            {
                return false;
            }

            return true;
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

            if (IsValueViewerConfigDK(dksname))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// The null and blank checks are repeated so that an invalid entry is neither user- nor
        /// system-created; without them the negation below would call it system-created.
        /// </summary>
        public bool IsDataKonfigSystemCreated(clsDataKonfig dk)
        {
            if (dk is null)
            {
                return false;
            }

            if (string.IsNullOrWhiteSpace(dk.sName))
            {
                return false;
            }

            return !IsDataKonfigUserCreated(dk);
        }

        public bool IsDataKonfigTriggerDK(clsDataKonfig dk)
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

            return IsTriggerDK(dksname);
        }

        static bool IsStartingWithAtSign(string dksname)
        {
            return dksname.StartsWith('@');
        }

        static bool IsSafeToUseSystemDKStartingWithAtSign(string dksname)
        {
            return _SafeSystemDKsStartingWithAtSign.Contains(dksname);
        }

        static bool IsUnsafeToUseSystemDK(string dksname)
        {
            return _UnsafeSystemDKsNotStartingWithAtSign.Contains(dksname);
        }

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
        private const string _ValueViewerConfigDKPrefix = "xVV_";

        static bool IsValueViewerConfigDK(string dksname)
        {
            return dksname.StartsWith(_ValueViewerConfigDKPrefix);
        }

        static bool IsTriggerDK(string dksname)
        {
            return _TriggerDKs.Contains(dksname);
        }

        /// <summary>
        /// The safe @ set is a separate HashSet filled with the trigger names, so it holds the same
        /// names as _TriggerDKs without being the same instance.
        /// </summary>
        static HashSet<string> InitSafeSystemDKs()
        {
            HashSet<string> safedksnames = [];
            HashSet<string> triggerdksnames = InitTriggerDKs();
            safedksnames.UnionWith(triggerdksnames);
            return safedksnames;
        }

        static HashSet<string> InitTriggerDKs()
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
                "@UhrzeitMinute",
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
                "xNetMacroEditorPages",
                "xUserCreatedDataKonfigs"
            ];
        }

        /// <summary>
        /// The Init methods build their own sets and read no other static field, so the order of
        /// these three fields among themselves does not matter.
        /// </summary>
        static readonly HashSet<string> _SafeSystemDKsStartingWithAtSign = InitSafeSystemDKs();
        static readonly HashSet<string> _TriggerDKs = InitTriggerDKs();
        static readonly HashSet<string> _UnsafeSystemDKsNotStartingWithAtSign = InitUnsafeSystemDKs();

        public bool ShouldDataKonfigBePushed(clsDataKonfig dk, int debugLevel)
        {
            if (dk is null)
            {
                return false;
            }

            string dksname = dk.sName;
            return ShouldDataKonfigBePushed(dksname, debugLevel);
        }

        public bool ShouldDataKonfigBePushed(string dksname, int debugLevel)
        {
            if (string.IsNullOrWhiteSpace(dksname))
            {
                return false;
            }

            bool gotList = _DebugLevelDks.TryGetValue(debugLevel, out var list);
            if (gotList is false)
            {
                // no list for this debug level,
                // push every dk
                return true;
            }

            // This match is case-insensitive, unlike the other name checks in this class, so
            // @SystemMessage is held back as well. LINQ Contains with a comparer scans the set
            // instead of hashing.
            return !list.Contains(dksname, StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Each level's set lists names to suppress: level 0 holds back every diagnostic, info and
        /// error name, and level 3 holds back only the diagnostics. Levels 3, 5 and 6 store the
        /// static sets themselves rather than copies.
        /// </summary>
        static Dictionary<int, HashSet<string>> InitDebugLevelDKDictionary()
        {
            var debugleveldictionary = new Dictionary<int, HashSet<string>>();

            // debug level 0 all dks
            var debuglevel0 = new HashSet<string>();
            debuglevel0.UnionWith(_DebugLevelDks_Diagnostics);
            debuglevel0.UnionWith(_DebugLevelDks_Infos);
            debuglevel0.UnionWith(_DebugLevelDks_Errors);
            debugleveldictionary.Add(0, debuglevel0);

            // debug level 1 no errors
            var debuglevel1 = new HashSet<string>();
            debuglevel1.UnionWith(_DebugLevelDks_Diagnostics);
            debuglevel1.UnionWith(_DebugLevelDks_Infos);
            debugleveldictionary.Add(1, debuglevel1);

            // debug level 2 no infos
            var debuglevel2 = new HashSet<string>();
            debuglevel2.UnionWith(_DebugLevelDks_Diagnostics);
            debuglevel2.UnionWith(_DebugLevelDks_Errors);
            debugleveldictionary.Add(2, debuglevel2);

            // debug level 3 only debug
            debugleveldictionary.Add(3, _DebugLevelDks_Diagnostics);

            // debug level 4 no debug
            var debuglevel4 = new HashSet<string>();
            debuglevel4.UnionWith(_DebugLevelDks_Infos);
            debuglevel4.UnionWith(_DebugLevelDks_Errors);
            debugleveldictionary.Add(4, debuglevel4);

            // debug level 5 only infos
            debugleveldictionary.Add(5, _DebugLevelDks_Infos);

            // debug level 6 only errors
            debugleveldictionary.Add(6, _DebugLevelDks_Errors);

            return debugleveldictionary;
        }

        /// <summary>
        /// Static initializers run in textual order, so these sets must stay declared before
        /// _DebugLevelDks. Otherwise InitDebugLevelDKDictionary would read them as null and
        /// UnionWith would throw when the type initializes.
        /// </summary>
        static readonly HashSet<string> _DebugLevelDks_Errors = ["@systemErrorMessage"];
        static readonly HashSet<string> _DebugLevelDks_Infos = ["@systemmessage"];
        static readonly HashSet<string> _DebugLevelDks_Diagnostics =
        [
            "@DBStackCount",
            "@UDPListCountHost",
            "@BWCountMacros",
            "@BWCountFormeln",
            "@BWCountRegeln"
        ];

        static readonly Dictionary<int, HashSet<string>> _DebugLevelDks = InitDebugLevelDKDictionary();

    }
}
