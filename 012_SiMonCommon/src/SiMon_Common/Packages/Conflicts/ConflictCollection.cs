namespace SiMon_Common.Packages.Conflicts;

/// <inheritdoc />
/// <summary>
/// Represents a collection of <see cref="Conflict"/> objects.
/// </summary>
public class ConflictCollection : List<Conflict>
{
    /// <summary>
    /// Creates a <see cref="ConflictCollection"/> instance from an <see cref="IEnumerable{T}"/> containing <see cref="Conflict"/>.
    /// </summary>
    /// <returns>A <see cref="ConflictCollection"/> containing the conflicts.</returns>
    public static ConflictCollection WithConflicts(IEnumerable<Conflict> conflicts)
    {
        // Builds a fresh collection so later changes do not touch the source sequence.
        var collection = new ConflictCollection();
        collection.AddRange(conflicts);
        return collection;
    }

    /// <summary>
    /// Represents a collection of conflicts without any conflicts.
    /// </summary>
    public static ConflictCollection NoConflicts => [];
}
