/*
 * Describes one unmet dependency: its package name, required and installed versions, a reason, and
 * the kind of dependency.
 */
using System;

using SiMon_Common.Enums;

namespace SiMon_Common.ReturnValues;

public class MissingDependency
{
    public string PackageName { get; set; }
    public Version RequiredVersion { get; set; }
    public Version InstalledVersion { get; set; }
    public string MissingReason { get; set; }
    public MissingDependencyType MissingDependencyType { get; set; }

    /// <summary>
    /// Omitted arguments leave both versions null, the reason empty, and the kind set to Package.
    /// </summary>
    public MissingDependency(string packageName,
                             Version? requiredVersion = null,
                             Version? installedVersion = null,
                             string missingReason = "",
                             MissingDependencyType dependencyType = MissingDependencyType.Package)
    {
        PackageName = packageName;
        RequiredVersion = requiredVersion;
        InstalledVersion = installedVersion;
        MissingReason = missingReason;
        MissingDependencyType = dependencyType;
    }
}
