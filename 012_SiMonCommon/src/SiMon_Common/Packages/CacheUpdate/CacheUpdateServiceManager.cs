/*
 * Bundles the cache instance and the services that cache updaters share into one object. Each
 * updater receives this object through its constructor instead of every dependency separately. All
 * members are get-only properties fixed from the primary-constructor parameters, so one manager
 * hands the same instances to every updater built with it.
 */
using SiMon_Classes;
using SiMon_Common.MacroEditor.Interfaces.Services;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Packages.CacheUpdate;

public class CacheUpdateServiceManager(
    clsCacheBase cache,
    IConflictResolver conflictResolver,
    ILocalStorageService localStorage,
    IExtendedLogger logger,
    IPageService pageService,
    IDatakonfigUpdateService datakonfigUpdateService)
{
    public clsCacheBase Cache { get; } = cache;
    
    public IPageService PageService { get; } = pageService;
    public IConflictResolver ConflictResolver { get; } = conflictResolver;
    public ILocalStorageService LocalStorage { get; } = localStorage;
    public IDatakonfigUpdateService DatakonfigUpdateService { get; } = datakonfigUpdateService;
    public IExtendedLogger Logger { get; } = logger;
}
