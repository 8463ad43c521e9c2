namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Loads the "_GlobalResources" schema of the cache into the application's global resources.
/// </summary>
public interface IGlobalResourceService
{
    void CheckForGlobalResources();
}
