using SiMon_Common.Interfaces;
using SiMon_Common.Models;

namespace RenreNo.WPF.Messages;

/// <summary>
/// A package has been removed from the cache.
/// </summary>
public class PackageHasBeenUninstalledMessage(InstalledPackage package) : IMessage
{
    public InstalledPackage Package { get; } = package;
}
