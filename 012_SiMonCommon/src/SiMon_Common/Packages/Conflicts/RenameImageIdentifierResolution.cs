#nullable enable

namespace SiMon_Common.Packages.Conflicts;

/// <summary>
/// Resolution that indicates that the image identifier of the package item needs to be updated
/// </summary>
/// <param name="UpdatedIdentifier">The identifier to set for the conflicting image</param>
public sealed record RenameImageIdentifierResolution(string UpdatedIdentifier) : ConflictResolution;
