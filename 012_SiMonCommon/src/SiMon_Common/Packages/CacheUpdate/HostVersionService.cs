/*
 * Returns the host assembly version reported by the injected cache, through the
 * IHostVersionService contract.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;

namespace SiMon_Common.Packages.CacheUpdate;

public class HostVersionService(clsCacheBase cache) : IHostVersionService
{
    private readonly clsCacheBase _Cache = cache;

    public Version GetHostVersion()
    {
        return _Cache.GetHostAssemblyVersion();
    }
}
