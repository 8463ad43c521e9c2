/*
 * Classifies the cached data configurations by their sName and decides, for each debug level,
 * whether a configuration's value should be pushed. The public Get methods copy the cache values
 * into a list and filter it with the matching Is method. Those methods return false for a null
 * configuration or a blank name, and otherwise test the name against fixed static lookup sets and
 * name prefixes. For any non-blank name, safe and unsafe are exact complements, and so are
 * user-created and system-created.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Services;

public class DataKonfigNameService : IDataKonfigNameService
{
    private const string _PageConfigDKPrefix = "xNetMacroEditorConfig_Page_";
    private const string _MacroOutputDKPrefix = "xEDT_";
    private const string _ValueViewerConfigDKPrefix = "xVV_";

    /// <summary>
    /// Holds the same names as the trigger set, as a separate instance. Every other name starting
    /// with @ counts as unsafe.
    /// </summary>
    private static readonly HashSet<string> _SafeSystemDKsStartingWithAtSign = InitSafeSystemDKs();

    private static readonly HashSet<string> _TriggerDKs = InitTriggerDKs();

    /// <summary>
    /// Exact, case-sensitive names that don't start with @ but still count as unsafe and
    /// system-created.
    /// </summary>
    private static readonly HashSet<string> _UnsafeSystemDKsNotStartingWithAtSign = InitUnsafeSystemDKs();

    /// <summary>
    /// These three groups are combined per debug level in InitDebugLevelDKDictionary. A name in the
    /// chosen level's combined set is not pushed.
    /// </summary>
    private static readonly HashSet<string> _DebugLevelDks_Errors = new()
    {
        "@systemErrorMessage"
    };

    private static readonly HashSet<string> _DebugLevelDks_Infos = new()
    {
        "@systemmessage"
    };

    private static readonly HashSet<string> _DebugLevelDks_Diagnostics = new()
    {
        "@DBStackCount",
        "@UDPListCountHost",
        "@BWCountMacros",
        "@BWCountFormeln",
        "@BWCountRegeln"
    };

    /// <summary>
    /// Static fields are initialized in textual order, so this must stay below the three group
    /// sets. If it moved above them, UnionWith would receive null while the type is being
    /// initialized.
    /// </summary>
    private static readonly Dictionary<int, HashSet<string>> _DebugLevelDks = InitDebugLevelDKDictionary();


    private readonly clsCacheBase _Cache;

    public DataKonfigNameService(clsCacheBase cache)
    {
        _Cache = cache;
    }

    public List<clsDataKonfig> GetUnsafeDataKonfigs()
    {
        // Reads the whole cache on each call. The returned list is new, so adding or removing
        // items does not change the cache.
        List<clsDataKonfig> dks = _Cache.NewDKCacheDictionary.Select(x => x.Value).ToList();
        return dks.Where(x => IsDataKonfigUnsafe(x)).ToList();
    }

    public List<clsDataKonfig> GetSafeDataKonfigs()
    {
        List<clsDataKonfig> dks = _Cache.NewDKCacheDictionary.Select(x => x.Value).ToList();
        return dks.Where(x => IsDataKonfigSafe(x)).ToList();
    }

    public List<clsDataKonfig> GetUserCreatedDataKonfigs()
    {
        List<clsDataKonfig> dks = _Cache.NewDKCacheDictionary.Select(x => x.Value).ToList();
        return dks.Where(x => IsDataKonfigUserCreated(x)).ToList();
    }

    public List<clsDataKonfig> GetSystemCreatedDataKonfigs()
    {
        List<clsDataKonfig> dks = _Cache.NewDKCacheDictionary.Select(x => x.Value).ToList();
        return dks.Where(x => IsDataKonfigSystemCreated(x)).ToList();
    }

    public List<clsDataKonfig> GetTriggerDKs()
    {
        List<clsDataKonfig> dks = _Cache.NewDKCacheDictionary.Select(x => x.Value).ToList();
        return dks.Where(x => IsDataKonfigTriggerDK(x)).ToList();
    }

    public List<clsDataKonfig> GetPageConfigDKs()
    {
        List<clsDataKonfig> dks = _Cache.NewDKCacheDictionary.Select(x => x.Value).ToList();
        return dks.Where(x => IsPageConfigDK(x.sName)).ToList();
    }

    public bool IsDataKonfigUnsafe(clsDataKonfig? dk)
    {
        if (dk is null) return false;

        string dksName = dk.sName;

        if (string.IsNullOrWhiteSpace(dksName)) return false;

        // Names starting with @ are decided by the safe list alone and never reach the checks
        // below. For example, "@Jahr" is safe and "@systemmessage" is unsafe.
        if (IsStartingWithAtSign(dksName)) return !IsSafeToUseSystemDKStartingWithAtSign(dksName);
        if (IsUnsafeToUseSystemDK(dksName)) return true;
        if (IsPageConfigDK(dksName)) return true;
        if (IsMacroOuputDK(dksName)) return true;
        // For example, "xVV_Chart1" is unsafe, and so is the bare prefix "xEDT_".
        if (IsValueViewerConfigDK(dksName)) return true;

        return false;
    }

    public bool IsDataKonfigSafe(clsDataKonfig? dk)
    {
        if (dk is null) return false;

        string dksName = dk.sName;

        if (string.IsNullOrWhiteSpace(dksName)) return false;

        if (IsStartingWithAtSign(dksName)) return IsSafeToUseSystemDKStartingWithAtSign(dksName);
        if (IsUnsafeToUseSystemDK(dksName)) return false;
        if (IsPageConfigDK(dksName)) return false;
        if (IsMacroOuputDK(dksName)) return false;
        if (IsValueViewerConfigDK(dksName)) return false;

        return true;
    }

    public bool IsDataKonfigUserCreated(clsDataKonfig? dk)
    {
        if (dk is null) return false;

        string dksName = dk.sName;

        if (string.IsNullOrWhiteSpace(dksName)) return false;

        // Every @ name is system-created, even the safe trigger names. Those names are the only
        // ones where safe and user-created disagree.
        if (IsStartingWithAtSign(dksName)) return false;
        if (IsUnsafeToUseSystemDK(dksName)) return false;
        if (IsPageConfigDK(dksName)) return false;
        if (IsMacroOuputDK(dksName)) return false;
        if (IsValueViewerConfigDK(dksName)) return false;

        return true;
    }

    public bool IsDataKonfigSystemCreated(clsDataKonfig? dk)
    {
        if (dk is null) return false;

        string dksName = dk.sName;

        if (string.IsNullOrWhiteSpace(dksName)) return false;

        // The blank-name check above is needed: without it, a blank name would get false from
        // IsDataKonfigUserCreated and be reported as system-created.
        return !IsDataKonfigUserCreated(dk);
    }

    public bool IsDataKonfigTriggerDK(clsDataKonfig? dk)
    {
        if (dk is null) return false;

        string dksName = dk.sName;

        if (string.IsNullOrWhiteSpace(dksName)) return false;

        return IsTriggerDK(dksName);
    }


    private static bool IsStartingWithAtSign(string dksname)
    {
        return dksname.StartsWith('@');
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

    private static bool IsMacroOuputDK(string dksname)
    {
        return dksname.StartsWith(_MacroOutputDKPrefix);
    }

    private static bool IsValueViewerConfigDK(string dksname)
    {
        return dksname.StartsWith(_ValueViewerConfigDKPrefix);
    }

    private static bool IsTriggerDK(string dksname)
    {
        return _TriggerDKs.Contains(dksname);
    }

    private static HashSet<string> InitSafeSystemDKs()
    {
        var ret = new HashSet<string>();

        // _TriggerDKs is declared below this set's field and is still null when this runs, so the
        // trigger names are built again here.
        var triggerDKs = InitTriggerDKs();

        ret.UnionWith(triggerDKs);

        return ret;
    }


    private static HashSet<string> InitTriggerDKs()
    {
        // Exact, case-sensitive names of the time-based and startup trigger configurations, which
        // also form the safe @ set.
        return new HashSet<string>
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
            "@UhrzeitMinute",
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

    private static HashSet<string> InitUnsafeSystemDKs()
    {
        return new HashSet<string>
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
            "xNetMacroEditorPages",
            "xUserCreatedDataKonfigs"
        };
    }

    public bool ShouldDataKonfigBePushed(clsDataKonfig dk, int debugLevel)
    {
        // A null configuration returns false before sName is read.
        if (dk is null) return false;

        string dksname = dk.sName;

        return ShouldDataKonfigBePushed(dksname, debugLevel);
    }

    public bool ShouldDataKonfigBePushed(string dksname, int debugLevel)
    {
        if (string.IsNullOrWhiteSpace(dksname)) return false;

        // A level with no entry, such as -1 or 7, pushes every non-blank name.
        if (!_DebugLevelDks.
            TryGetValue(debugLevel, out var doNotPushDKs))
        {
            return true;
        }

        // Unlike the classification sets, this lookup ignores case. For example, at level 5
        // "@SystemMessage" is withheld but "@systemErrorMessage" is still pushed.
        bool shouldBePushed = !doNotPushDKs.Contains(dksname, StringComparer.OrdinalIgnoreCase);
        return shouldBePushed;
    }
    
    private static Dictionary<int, HashSet<string>> InitDebugLevelDKDictionary()
    {
        // Each level gets its own new set, so the shared group sets are never changed through it.
        // For example, level 3 pushes both messages but withholds the counters.
        var dict = new Dictionary<int, HashSet<string>>();
        
        
        // Set 0 : Errors,Infos, Diagnostics
        var set_0 = new HashSet<string>();
        set_0.UnionWith(_DebugLevelDks_Diagnostics);
        set_0.UnionWith(_DebugLevelDks_Infos);
        set_0.UnionWith(_DebugLevelDks_Errors);
        dict.Add(0, set_0);
        
        // Set 1: Infos, Diagnostics
        var set_1 = new HashSet<string>();
        set_1.UnionWith(_DebugLevelDks_Diagnostics);
        set_1.UnionWith(_DebugLevelDks_Infos);
        dict.Add(1, set_1);
        
        // Set 2: Errors, Diagnostics
        var set_2 = new HashSet<string>();
        set_2.UnionWith(_DebugLevelDks_Diagnostics);
        set_2.UnionWith(_DebugLevelDks_Errors);
        dict.Add(2, set_2);
        
        // Set 3: Diagnostics
        var set_3 = new HashSet<string>();
        set_3.UnionWith(_DebugLevelDks_Diagnostics);
        dict.Add(3, set_3);
        
        // Set 4: Infos, Errors
        var set_4 = new HashSet<string>();
        set_4.UnionWith(_DebugLevelDks_Infos);
        set_4.UnionWith(_DebugLevelDks_Errors);
        dict.Add(4, set_4);
        
        // Set 5: Infos
        var set_5 = new HashSet<string>();
        set_5.UnionWith(_DebugLevelDks_Infos);
        dict.Add(5, set_5);
        
        // Set 6: Errors
        var set_6 = new HashSet<string>();
        set_6.UnionWith(_DebugLevelDks_Errors);
        dict.Add(6, set_6);
        
        return dict;
    }
}
