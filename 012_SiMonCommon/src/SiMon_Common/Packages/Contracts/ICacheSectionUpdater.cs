/*
 * Contracts for updaters that each handle one section of the package cache. The non-generic
 * interface lets a caller run conflict checks, additions and removals over a mixed list of
 * updaters, writing into shared report containers. The generic interface adds typed Add, Remove
 * and conflict checks over loaded entries.
 */
using SiMon_Classes;
using SiMon_Common.Packages.CacheUpdate;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.Contracts
{
    public interface ICacheSectionUpdater
    {
        Task<ConflictCollection> CheckForConflicts(PackageImportContainer importData, CacheUpdateSettings settings);
        Task AddOrUpdateAndReport(PackageImportContainer importData, CacheUpdateReport container, CacheUpdateSettings settings);
        Task RemoveAndReport(clsPaketBeschreibung packageInfo, CacheRemoveReport container, CacheUpdateSettings settings);
    }

    /// <summary>
    /// TEntry is constrained to PMEntryBase, which matches the RemoveResults&lt;TEntry&gt; that
    /// Remove returns.
    /// </summary>
    public interface ICacheSectionUpdater<TEntry, TSimonType> : ICacheSectionUpdater 
        where TEntry : PMEntryBase
    {
        /// <summary>
        /// Overloads accept a batch or a single loaded item, and both return the same results type.
        /// </summary>
        Task<AddOrUpdateResults<TEntry, TSimonType>> Add(IEnumerable<LoadingResult<TEntry, TSimonType>> items, CacheUpdateSettings settings);
        Task<AddOrUpdateResults<TEntry, TSimonType>> Add(LoadingResult<TEntry, TSimonType> item, CacheUpdateSettings settings);

        Task<ConflictCollection> CheckForConflicts(IEnumerable<LoadingResult<TEntry, TSimonType>> items, CacheUpdateSettings settings);

        Task<RemoveResults<TEntry>> Remove(IEnumerable<TEntry> items, CacheUpdateSettings settings);
        Task<RemoveResults<TEntry>> Remove(TEntry item, CacheUpdateSettings settings);
    }
}
