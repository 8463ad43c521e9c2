namespace SiMon_Common.Models;

/// <summary>
/// The version running here and the version offered online.
/// </summary>
public record VersionUpdate(Version CurrentVersion, Version UpdatedVersion);
