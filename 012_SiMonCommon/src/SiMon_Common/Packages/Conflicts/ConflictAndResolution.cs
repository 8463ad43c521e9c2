/*
 * Pairs a conflict with the resolution chosen for it.
 */
#nullable enable


namespace SiMon_Common.Packages.Conflicts;

public record ConflictAndResolution<TConflict>(TConflict Conflict, ConflictResolution Resolution)
    where TConflict : Conflict
{
}
