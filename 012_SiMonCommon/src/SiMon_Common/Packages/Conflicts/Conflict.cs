namespace SiMon_Common.Packages.Conflicts;

/// <summary>
/// Represents an abstract base class for defining a conflict that occurs during package importing.
/// </summary>
[ExpectedResolutions(typeof(ConflictResolution))]
public abstract class Conflict;
