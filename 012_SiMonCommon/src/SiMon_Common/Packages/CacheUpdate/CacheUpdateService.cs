using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.CacheUpdate;

/// <summary>
/// Runs every updater from the factory in turn for conflict checks, updates and removals, merging
/// their output into a single collection or report.
/// </summary>
public class CacheUpdateService(ICacheUpdaterFactory cacheUpdaterFactory) : ICacheUpdateService
{
    private readonly ICacheUpdaterFactory _CacheUpdaterFactory = cacheUpdaterFactory;

    /// <summary>
    /// Checks for <see cref="Conflict"/> s that would arise from the passed <see cref="PackageImportContainer"/>
    /// when integrated into the cache. Always returns <see cref="CacheConflictResults.IsT0"/>. 
    /// Implicit casting via <see cref="SiMon_Common.ReturnValues.ErrorExtensions.AsError(string, System.Exception)"/>
    /// should be used if necessary. 
    /// </summary>
    /// <param name="cacheImportData"></param>
    /// <param name="settings"></param>
    /// <returns></returns>
    public async Task<CacheConflictResults> CheckForConflicts(PackageImportContainer cacheImportData, CacheUpdateSettings settings)
    {
        // Collects conflicts from all updaters; an empty collection means no updater found a
        // conflict.
        var conflictCollection = new ConflictCollection();

        // Updaters run one after another, never in parallel, because they all write into shared
        // collections and reports and may touch the same cache.
        var updaters = _CacheUpdaterFactory.Get();
        foreach (var updater in updaters)
        {
            var conflicts = await updater.CheckForConflicts(cacheImportData, settings);
            conflictCollection.AddRange(conflicts);   
        }

        // Converts implicitly to the conflict branch of the result; this method never builds the
        // error branch itself.
        return conflictCollection;
    }

    /// <summary>
    /// Tries to perform all necessary updates to the cache instance based on the data 
    /// in <paramref name="cacheImportData"/>. Always returns <see cref="CacheUpdateResults.IsT0"/>. 
    /// Implicit casting via <see cref="SiMon_Common.ReturnValues.ErrorExtensions.AsError(string, System.Exception)"/>
    /// should be used if necessary.
    /// </summary>
    /// <param name="cacheImportData"></param>
    /// <param name="settings"></param>
    /// <returns></returns>
    public async Task<CacheUpdateResults> UpdateCache(PackageImportContainer cacheImportData, CacheUpdateSettings settings)
    {
        // Every updater writes its own section of this one report, so the report is complete only
        // once the loop has finished.
        var report = new CacheUpdateReport();

        var updaters = _CacheUpdaterFactory.Get();
        foreach (var updater in updaters)
            await updater.AddOrUpdateAndReport(cacheImportData, report, settings);
        
        // Returns success even when items failed; per-item failures are recorded inside the
        // report.
        return report.AsSuccess();
    }

    /// <summary>
    /// Tries to perform all necessary removals to the cache instance based on the data 
    /// in <paramref name="packageInfo"/>. Always returns <see cref="CacheRemoveResults.IsT0"/>. 
    /// Implicit casting via <see cref="SiMon_Common.ReturnValues.ErrorExtensions.AsError(string, System.Exception)"/>
    /// should be used if necessary.
    /// </summary>
    /// <param name="packageInfo"></param>
    /// <param name="settings"></param>
    /// <returns></returns>
    public async Task<CacheRemoveResults> RemoveFromCache(clsPaketBeschreibung packageInfo, CacheUpdateSettings settings)
    {
        var report = new CacheRemoveReport();

        var updaters = _CacheUpdaterFactory.Get();
        foreach (var updater in updaters)
            await updater.RemoveAndReport(packageInfo, report, settings);
        
        // As with updates, failures to remove single items are listed in the report instead of
        // changing the overall result.
        return report.AsSuccess();
    }
}
