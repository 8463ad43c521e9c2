/*
 * Top-level cache contract: it checks an import for conflicts, applies it to the cache, or removes
 * a described package. Each call returns its own results type.
 */
using SiMon_Classes;
using SiMon_Common.Packages.CacheUpdate;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.Contracts
{
    public interface ICacheUpdateService
    {
        Task<CacheConflictResults> CheckForConflicts(PackageImportContainer cacheImportData,
            CacheUpdateSettings settings);

        Task<CacheUpdateResults> UpdateCache(PackageImportContainer cacheImportData,
            CacheUpdateSettings settings);

        Task<CacheRemoveResults> RemoveFromCache(clsPaketBeschreibung packageInfo,
            CacheUpdateSettings settings);
    }
}
