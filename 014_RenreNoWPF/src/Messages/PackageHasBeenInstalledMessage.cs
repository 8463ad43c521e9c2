using SiMon_Common.Interfaces;
using SiMon_Common.Models;

namespace RenreNo.WPF.Messages;

/// <summary>
/// A package has been installed into the cache.
/// </summary>
public class PackageHasBeenInstalledMessage(InstalledPackage package) : IMessage
{
    public InstalledPackage Package { get; } = package;
}
