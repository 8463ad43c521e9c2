#nullable enable


namespace SiMon_Common.Packages.Conflicts;

/// <summary>
/// Resolution that indicates package data should replace the cache data
/// </summary>
public sealed record OverwriteResolution() : ConflictResolution;
