using SiMon_Classes;
using SiMon_Common.Packages.Conflicts;

namespace SiMon_Common.Packages.CacheUpdate;

/// <summary>
/// Per-run options passed to every updater during one update or removal.
/// </summary>
public class CacheUpdateSettings
{
    /// <summary>
    /// The instance of <see cref="clsCacheBase"/> to use for the update. If this is not set, the
    /// instance of <see cref="clsCacheBase"/> on <see cref="CacheUpdateServiceManager.Cache"/> from
    /// the managing manager class <see cref="CacheUpdateServiceManager"/> will be used.
    /// </summary>
    public clsCacheBase CacheInstance
    {
        get;
        set;
    }

    /// <summary>
    /// The <see cref="clsPaketBeschreibung"/> for the package that will be added. This is required and must be passed upon creation.
    /// </summary>
    public required clsPaketBeschreibung PackageInfo { get; init; }

    /// <summary>
    /// Starts empty; the caller fills it with choices for conflicts found by the check before
    /// running the update.
    /// </summary>
    public ConflictResolutionCollection ConflictResolutions { get; } = [];

    /// <summary>
    /// Defaults to a no-op reporter so callers may omit it, but it can still be set to null.
    /// </summary>
    public IProgress<clsDateString>? Progress { get; set; } = new Progress<clsDateString>(_ => { });
}
