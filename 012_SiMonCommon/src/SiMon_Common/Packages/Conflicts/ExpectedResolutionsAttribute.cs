#nullable enable

using System;
using System.Collections.Generic;

namespace SiMon_Common.Packages.Conflicts;

/// <summary>
/// Defines the expected/possible resolutions for a given type of conflict
/// </summary>
[AttributeUsage(AttributeTargets.Class)]
public class ExpectedResolutionsAttribute : Attribute
{
    /// <summary>
    /// The allowed resolutions for a conflict
    /// </summary>
    public List<Type> ResolutionTypes { get; } = [];

    /// <summary>
    /// Constructor. Configures the expected resolutions for a conflict
    /// </summary>
    /// <param name="resolutionTypes">Possible resolutions for the conflict</param>
    public ExpectedResolutionsAttribute(params Type[] resolutionTypes)
    {
        // No check is made here that each type is a ConflictResolution.
        ResolutionTypes.AddRange(resolutionTypes);
    }
}
