namespace SiMon_Common.Packages.Conflicts;

/// <inheritdoc />
/// <summary>
/// Represents a collection of conflicts and their resolutions.
/// </summary>
public class ConflictResolutionCollection : Dictionary<Conflict, ConflictResolution>
{
    /// <summary>
    /// Filters by runtime conflict type and casts the keys; the dictionary order is not guaranteed.
    /// </summary>
    public IEnumerable<ConflictAndResolution<TConflict>> FindConflicts<TConflict>()
        where TConflict : Conflict
        => this.Where(x => x.Key is TConflict).Select(x => new ConflictAndResolution<TConflict>((TConflict)x.Key, x.Value));
}
