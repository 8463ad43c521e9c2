/*
 * Forms the common base for updaters that import package data into one section of the cache or
 * remove it again. Construction copies the cache and services out of CacheUpdateServiceManager
 * once, and GetCache then prefers the cache carried in the settings. The public report methods run
 * a fixed pipeline: the subclass picks its relevant items from the import container or package
 * description, the abstract Add or Remove applies them, and the results are copied into the
 * subclass-chosen section of the shared report. Conflict checking reports none unless a subclass
 * overrides it.
 */
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.MacroEditor.Interfaces.Services;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.CacheUpdate;

public abstract class AbstractCacheUpdater<TEntry, TSimonType> : ICacheSectionUpdater<TEntry, TSimonType>
    where TEntry : PMEntryBase
{
    protected readonly CacheUpdateServiceManager _ServiceManager;
    /// <summary>
    /// Fallback cache, used whenever the settings carry no cache instance of their own.
    /// </summary>
    protected readonly clsCacheBase _Cache;
    protected readonly IConflictResolver _ConflictResolver;
    protected readonly ILocalStorageService _LocalStorage;
    protected readonly IPageService _PageService;
    protected readonly IDatakonfigUpdateService _DatakonfigUpdateService;
    protected readonly IExtendedLogger _Logger;
    protected AbstractCacheUpdater(CacheUpdateServiceManager serviceManager)
    {
        _ServiceManager = serviceManager;
        _Cache = serviceManager.Cache;
        _ConflictResolver = serviceManager.ConflictResolver;
        _LocalStorage = serviceManager.LocalStorage;
        _PageService = serviceManager.PageService;
        _DatakonfigUpdateService = serviceManager.DatakonfigUpdateService;
        _Logger = serviceManager.Logger;
    }

    protected clsCacheBase GetCache(CacheUpdateSettings settings)
    {
        var cache = settings.CacheInstance;
        // A non-null settings.CacheInstance always wins, so a caller can run an update against a
        // cache other than the injected one.
        return cache != null ? cache : _Cache;
    }

    protected abstract IEnumerable<LoadingResult<TEntry, TSimonType>> GetRelevantImportData(PackageImportContainer container);
    protected abstract IEnumerable<TEntry> GetRelevantRemoveData(clsPaketBeschreibung container);

    protected abstract UpdateReport<TSimonType> GetUpdateReport(CacheUpdateReport report);
    protected abstract RemoveReport<TEntry> GetRemoveReport(CacheRemoveReport report);

    public async Task AddOrUpdateAndReport(
        PackageImportContainer importData,
        CacheUpdateReport container,
        CacheUpdateSettings settings)
    {
        // Items are extracted, applied through Add, and only then written to the report, so the
        // report reflects what Add actually did.
        var items = GetRelevantImportData(importData);
        var results = await Add(items, settings);
        AddResultsToUpdateReport(results, container);
    }
    public async Task RemoveAndReport(
        clsPaketBeschreibung packageInfo,
        CacheRemoveReport container,
        CacheUpdateSettings settings)
    {
        var items = GetRelevantRemoveData(packageInfo);
        var results = await Remove(items, settings);
        AddResultsToUpdateReport(results, container);
    }

    public async Task<ConflictCollection> CheckForConflicts(
        PackageImportContainer importData, CacheUpdateSettings settings)
    {
        var items = GetRelevantImportData(importData);
        return await CheckForConflicts(items, settings);
    }

    /// <summary>
    /// Default for sections without conflict rules: nothing is inspected and the result is always
    /// NoConflicts.
    /// </summary>
    public virtual async Task<ConflictCollection> CheckForConflicts(
        IEnumerable<LoadingResult<TEntry, TSimonType>> items, CacheUpdateSettings settings)
    {
        await Task.CompletedTask;
        return ConflictCollection.NoConflicts;
    }

    protected static ConflictCollection CreateConflictCollection(IEnumerable<Conflict> foundConflicts)
    {
        // An empty sequence yields NoConflicts rather than a WithConflicts collection holding
        // nothing.
        return foundConflicts.Any()
            ? ConflictCollection.WithConflicts(foundConflicts)
            : ConflictCollection.NoConflicts;
    }
    protected void AddResultsToUpdateReport(AddOrUpdateResults<TEntry, TSimonType> results, CacheUpdateReport report)
    {
        var updateReport = GetUpdateReport(report);
        // Added and updated items are reported by their loaded cache object; skipped and failed
        // ones are paired with the value stored for them in the results.
        updateReport.Added.AddRange(results.AddedItems.Select(x => x.Result));
        updateReport.Updated.AddRange(results.UpdatedItems.Select(x => x.Result));
        updateReport.NotAddedOrUpdated.AddRange(
            results.NotAddedOrUpdatedItems.Select(x => new NotAddedOrUpdated<TSimonType>(x.Key.Result, x.Value)));
        updateReport.Errors.AddRange(
            results.Errors.Select(x => new ErrorItem<TSimonType>(x.Key.Result, x.Value)));
    }
    protected void AddResultsToUpdateReport(RemoveResults<TEntry> results, CacheRemoveReport report)
    {
        var removeReport = GetRemoveReport(report);
        // Removed entries are copied as they are; the other two lists pair each config entry with
        // its stored value.
        removeReport.Removed.AddRange(results.RemovedItems.Select(x => x));
        removeReport.NotRemoved.AddRange(results.NotRemovedItems.Select(x => new NotRemoved<TEntry>(x.Key, x.Value)));
        removeReport.Errors.AddRange(results.Errors.Select(x => new ErrorItem<TEntry>(x.Key, x.Value)));
    }

    public abstract Task<AddOrUpdateResults<TEntry, TSimonType>> Add(
        LoadingResult<TEntry, TSimonType> item, CacheUpdateSettings settings);
    public abstract Task<AddOrUpdateResults<TEntry, TSimonType>> Add(
        IEnumerable<LoadingResult<TEntry, TSimonType>> items, CacheUpdateSettings settings);
    public abstract Task<RemoveResults<TEntry>> Remove(TEntry item, CacheUpdateSettings settings);
    public abstract Task<RemoveResults<TEntry>> Remove(IEnumerable<TEntry> items, CacheUpdateSettings settings);
}
