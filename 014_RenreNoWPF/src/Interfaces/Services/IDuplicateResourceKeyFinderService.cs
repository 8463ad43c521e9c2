using RenreNo.WPF.Models;

namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// Finds keys that stand twice in the global resources.
/// </summary>
public interface IDuplicateResourceKeyFinderService
{
    DuplicateKeyFinderResult FindDuplicateXamlKeys();
    DuplicateKeyFinderResult FindDuplicateXamarinKeys();
}
