using SiMon_Classes;

namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// Collects items that are cleaned up together.
/// </summary>
public interface ICleanUpService
{
    void RegisterForCleanUp(ICleanUp cleanUpItem);
    void CleanUp();
}
