/*
 * Keeps one DevOpsCache per identifier string, creating it on first request and returning the same
 * instance afterwards. Lookups and inserts share one lock, while clearing and listing work on the
 * dictionary directly.
 */
using System.Collections.Generic;
using SiMon_Classes;

namespace RenreNo.WPF.Services;

using Interfaces.Services;
using Models;

public class CacheService : ICacheService
{
    private readonly ILogger _Logger;
    private readonly Dictionary<string, DevOpsCache> _CacheInstances;
    private readonly object _CacheLock = new();
        
    public CacheService(ILogger logger)
    {
        _Logger = logger;
        _CacheInstances = new();
    }
          
    public void CleanUp()
    {
        _CacheInstances.Clear();
    }

    public Dictionary<string, DevOpsCache> GetAllCaches()
    {
        return _CacheInstances;
    }

    public DevOpsCache GetCache(string identifier)
    {
        lock (_CacheLock)
        {
            // A key that maps to null is dropped and replaced by a fresh cache.
            if (_CacheInstances.TryGetValue(identifier, out var result))
            {
                if (result is not null) 
                    return result;
                
                _CacheInstances.Remove(identifier);
                return CreateNewCache(identifier);
            }

            return CreateNewCache(identifier);
        }
    }

    private DevOpsCache CreateNewCache(string identifier)
    {
        var newCache = new DevOpsCache(identifier, _Logger);
            
        // Monitor locks are reentrant, so taking the lock again when called from GetCache does not
        // deadlock.
        lock (_CacheLock)
        {
            _CacheInstances.Add(identifier, newCache);
        }

        return newCache;
    }
}
