using RenreNo.WPF.Models;

namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// One cache per host identifier.
/// </summary>
public interface ICacheService
{
    void CleanUp();
    Dictionary<string, DevOpsCache> GetAllCaches();
    DevOpsCache GetCache(string identifier);
}
