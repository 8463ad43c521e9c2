#nullable enable

namespace SiMon_Common.Packages.Conflicts;

/// <summary>
/// Resolution that indicates that the conflict should be avoided by skipping the update completely
/// </summary>
public sealed record SkipResolution() : ConflictResolution;
