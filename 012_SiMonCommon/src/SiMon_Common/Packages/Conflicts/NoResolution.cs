#nullable enable

namespace SiMon_Common.Packages.Conflicts;

/// <summary>
/// Indicates that no resolution was returned to the handler
/// </summary>
public sealed record NoResolution() : ConflictResolution;
