#nullable enable

using SiMon_Classes;
using System.Collections.Generic;
using System.Text.Json;

namespace SiMon_Common.Packages.Conflicts;

/// <summary>
/// 
/// Represents a conflict. specifically when a <see cref="Package"/> has dependencies that do not exist
/// 
/// </summary>
public class MissingDependencyPackage : Conflict
{

    /// <summary>
    /// 
    /// The name of the <see cref="Package"/> that has missing dependencies
    /// 
    /// </summary>
    public string PackageName { get; set; } = string.Empty;

    /// <summary>
    /// Currently registered packages in the cache
    /// </summary>
    public List<string> CurrentPackages { get; } = [];

    /// <summary>
    /// Dependency packages that are missing
    /// </summary>
    public List<string> MissingPackages { get; } = [];


}
