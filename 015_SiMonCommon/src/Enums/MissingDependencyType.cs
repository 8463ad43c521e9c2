namespace SiMon_Common.Enums;

/// <summary>
/// What a missing dependency is: another package, a package the dependency needs, or a host package.
/// </summary>
public enum MissingDependencyType
{
    Package,
    depPackage,
    hostPaket
}
