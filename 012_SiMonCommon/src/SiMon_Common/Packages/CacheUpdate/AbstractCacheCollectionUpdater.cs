/*
 * Adds, updates and removes items in a collection-shaped cache section, matching cached items to
 * incoming ones by their identifier. A batch add builds one identifier dictionary from the cache
 * and shares it across every item. Each item is then either appended and recorded in that
 * dictionary, or, if already present, passed through CheckIfItemCanBeUpdated and handed to the
 * subclass's Update. Removal goes entry by entry: it refuses entries not marked overwriteable and
 * otherwise deletes the first cached item whose identifier equals the entry's sname. Subclasses
 * supply the collection and the per-field update.
 */
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Packages.CacheUpdate;

public abstract class AbstractCacheCollectionUpdater<TEntry, TSimonType>
    : AbstractCacheUpdater<TEntry, TSimonType>
    where TEntry: PMEntryBase
    where TSimonType: IDevOpsChangeable
{
    /// <summary>
    /// Must return the live collection of the given cache, because adds and removes are applied to
    /// it directly.
    /// </summary>
    protected abstract ICollection<TSimonType> GetCacheCollection(clsCacheBase cacheInstance);
    protected Dictionary<string, TSimonType> GetIdentifierDictionary(clsCacheBase cacheInstance)
    {
        // Keys use the default case-sensitive string comparer, and ToDictionary throws
        // ArgumentException if two cached items share an identifier.
        return GetCacheCollection(cacheInstance).ToDictionary(x => x.GetIdentifier());
    }
    protected bool TryFindItemByIdentifier(
        clsCacheBase cacheInstance,
        string identifer,
        [NotNullWhen(true)] out TSimonType? foundItem)
    {
        // Unlike the dictionary path, this linear scan ignores case, so "Abc" finds a cached
        // "ABC"; foundItem is the first match or default.
        foundItem = GetCacheCollection(cacheInstance).FirstOrDefault(
            x => x.GetIdentifier().Equals(identifer, StringComparison.InvariantCultureIgnoreCase));

        return foundItem != null;
    }
    protected static bool TryFindItemByIdentifier(
        Dictionary<string, TSimonType> itemsByIdentifier,
        string identifer,
        [NotNullWhen(true)] out TSimonType? foundItem)
    {
        // Case sensitivity here follows the dictionary's comparer, which is case-sensitive when
        // the dictionary comes from GetIdentifierDictionary.
        return itemsByIdentifier.TryGetValue(identifer, out foundItem);
    }

    protected AbstractCacheCollectionUpdater(CacheUpdateServiceManager serviceManager) : base(serviceManager)
    {

    }

    public override async Task<AddOrUpdateResults<TEntry, TSimonType>> Add(
        LoadingResult<TEntry, TSimonType> item,
        CacheUpdateSettings settings)
    {
        // Passing null makes the single-item overload build its own identifier dictionary from the
        // cache.
        var result = await AddToCacheCollection(item, settings: settings, itemsByIdentifier: null);
        return AddOrUpdateResults<TEntry, TSimonType>.FromSingle(result, item);
    }
    public override async Task<AddOrUpdateResults<TEntry, TSimonType>> Add(
        IEnumerable<LoadingResult<TEntry, TSimonType>> items,
        CacheUpdateSettings settings)
    {
        return await AddToCacheCollection(items, settings);
    }

    public override async Task<RemoveResults<TEntry>> Remove(TEntry item, CacheUpdateSettings settings)
    {
        var progress = settings.Progress;
        var result = RemoveFromCacheCollection(item, GetCache(settings), progress);
        // The work is synchronous; awaiting the completed task only satisfies the async signature.
        await Task.CompletedTask;
        return RemoveResults<TEntry>.FromSingle(result, item);
    }
    public override async Task<RemoveResults<TEntry>> Remove(IEnumerable<TEntry> items, CacheUpdateSettings settings)
    {
        var progress = settings.Progress;
        await Task.CompletedTask;
        return RemoveFromCacheCollection(items, GetCache(settings), progress);
    }

    protected virtual async Task<AddOrUpdateResults<TEntry, TSimonType>> AddToCacheCollection(
        IEnumerable<LoadingResult<TEntry, TSimonType>> loadingResults,
        CacheUpdateSettings settings)
    {
        AddOrUpdateResults<TEntry, TSimonType> results = new();
        var cache = GetCache(settings);
        // Built once so every item in the batch shares it. An identifier repeated within the batch
        // is added the first time and goes to the update check the second time.
        var itemDict = GetIdentifierDictionary(cache);
        var progress = settings.Progress;

        foreach (var loadingResult in loadingResults)
        {
            var result = await AddToCacheCollection(loadingResult, settings: settings, itemsByIdentifier: itemDict);
            results.Add(result, loadingResult);
        }

        // Only the summary is reported here; per-item messages come from the single-item overload.
        var totalAddedUpdated = results.AddedItems.Count + results.UpdatedItems.Count;
        var skippedItems = results.NotAddedOrUpdatedItems.Count;
        progress.Report($"Added/updated {totalAddedUpdated} entries, skipped {skippedItems}");
        return results;
    }

    protected virtual async Task<AddOrUpdateResult> AddToCacheCollection(
        LoadingResult<TEntry, TSimonType> loadingResult,
        CacheUpdateSettings settings,
        Dictionary<string, TSimonType>? itemsByIdentifier = null)
    {
        var cache = GetCache(settings);
        itemsByIdentifier ??= GetIdentifierDictionary(cache);
        await Task.CompletedTask;
        var progress = settings.Progress;
        var (configEntry, loadedItem) = loadingResult;

        var name = loadedItem.GetIdentifier();
        // A missing key means a new item. It is appended to the cache collection and also recorded
        // in the dictionary, so later items of the same batch see it.
        if (!itemsByIdentifier.TryGetValue(name, out var existingItem) || existingItem == null)
        {
            GetCacheCollection(cache).Add(loadedItem);
            itemsByIdentifier.Add(name, loadedItem);
            progress.Report($"Adding item with identifier ({name})");
            return new Added();
        }

        var updateResult = CheckIfItemCanBeUpdated(configEntry, loadedItem, existingItem, progress);
        // TryPickT1 succeeds when the check produced NotAddedOrUpdated; that result is returned as
        // is and the existing item stays untouched.
        if (updateResult.TryPickT1(out var notUpdatable, out var _))
            return notUpdatable;

        progress.Report($"Found existing item with same identifier ({name}), updating the item");
        // Update changes the cached instance in place; loadedItem itself is not inserted.
        Update(existingItem, loadedItem);
        return new Updated();
    }

    protected virtual UpdatableResult CheckIfItemCanBeUpdated(
        TEntry entry,
        TSimonType loadedItem,
        TSimonType existingItem,
        IProgress<clsDateString> progress)
    {
        // The base rule looks only at the config entry's overwriteable flag, not at either item.
        bool canBeUpdated = entry.overwriteable;
        if (canBeUpdated)
            return new Updatable();

        string reason = $"Found existing item with sname {entry.sname}, but it is marked as not overwritable, skipping";
        progress.Report(reason, MessagePriority.Important);
        return new NotAddedOrUpdated(reason);
    }

    protected abstract void Update(TSimonType existingItem, TSimonType updateItem);

    protected RemoveResults<TEntry> RemoveFromCacheCollection(
        IEnumerable<TEntry> configEntries,
        clsCacheBase cache,
        IProgress<clsDateString> progress)
    {
        RemoveResults<TEntry> results = new();
        foreach (var configEntry in configEntries)
        {
            var result = RemoveFromCacheCollection(configEntry, cache, progress);
            results.Add(result, configEntry);
        }

        var removedCount = results.RemovedItems.Count;
        var failedCount = results.NotRemovedItems.Count;
        progress.Report($"Removed {removedCount} entries, failed to remove {failedCount}");

        return results;
    }

    protected RemoveResult RemoveFromCacheCollection(TEntry configEntry, clsCacheBase cache, IProgress<clsDateString> progress)
    {
        string itemName = configEntry.sname;
        bool overwriteFlag = configEntry.overwriteable;
        // The overwriteable flag also guards deletion, so a non-overwriteable entry is reported as
        // NotRemoved without searching the cache.
        if (!overwriteFlag)
        {
            string reason = $"Item '{configEntry}' is set to not overwrite, so it wont be deleted";
            progress.Report(reason, MessagePriority.Important);
            return new NotRemoved(reason);
        }

        // Like adding, removal works on the cache given in the settings, else the injected one.
        // The identifier match here is case-sensitive.
        var itemToRemove = GetCacheCollection(cache).FirstOrDefault(x => string.Equals(x.GetIdentifier(), itemName));
        if(itemToRemove == null)
        {
            const MessagePriority importance = MessagePriority.Error;
            string message = $"Could not find and uninstall {configEntry}";
            progress.Report(message, importance);
            return new NotRemoved(message);
        }

        // Reached only when a match was found; a false return from Remove becomes NotRemoved with
        // a generic reason.
        bool success = GetCacheCollection(cache).Remove(itemToRemove);
        return success ? new Removed() : new NotRemoved("Unknown reason");
    }
}
