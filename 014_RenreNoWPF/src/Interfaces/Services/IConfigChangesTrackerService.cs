using RenreNo.WPF.Models;

namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// Keeps the host's configuration as last received and finds the differences to the cache.
/// </summary>
public interface IConfigChangesTrackerService
{
    string CurrentConfigurationData { get; }
    void UpdateConfigurationData(string data);
    Task<ConfigurationChange> FindChangesInConfigurationAsync();
    ConfigurationChange FindChangesInConfiguration();
}
