namespace SiMon_Common.Packages.Conflicts;

/// <summary>
/// Represents the resolution chosen for a conflict that occurred during package extraction.
/// </summary>
public abstract record ConflictResolution;
