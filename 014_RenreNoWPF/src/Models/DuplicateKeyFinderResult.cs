using System;
using System.Collections.Generic;

namespace RenreNo.WPF.Models;

/// <summary>
/// Result of a <see cref="DuplicateKeyFinder"/> operation.
/// </summary>
public class DuplicateKeyFinderResult
{
    #region Properties

    /// <summary>
    /// True only when the list constructor received at least one key.
    /// </summary>
    public bool HasDuplicateKeys { get; }

    public List<string> DuplicateKeys { get; } = [];

    #endregion

    #region Public static vars

    /// <summary>
    /// Gets an instance of <see cref="DuplicateKeyFinderResult"/>
    /// that represents a result without
    /// any duplicate keys.
    /// </summary>
    public static DuplicateKeyFinderResult NoDuplicates { get; } = new();

    #endregion

    #region Constructors

    /// <summary>
    /// Used only to build NoDuplicates, which has an empty list and HasDuplicateKeys false.
    /// </summary>
    private DuplicateKeyFinderResult()
    {
    }

    /// <summary>
    /// Constructs a new instance of <see cref="DuplicateKeyFinderResult"/>.
    /// </summary>
    /// <param name="duplicateKeys">The list of duplicated keys.
    /// Must not be <see langword="null"/>.
    /// An empty list yields a result without duplicate keys,
    /// like <see cref="NoDuplicates"/>.</param>
    public DuplicateKeyFinderResult(List<string> duplicateKeys)
    {
        if (duplicateKeys == null) throw new ArgumentNullException(nameof(duplicateKeys));

        // An empty list leaves the defaults, matching NoDuplicates.
        if (duplicateKeys.Count == 0)
            return;

        HasDuplicateKeys = true;
        // Keys are copied, so later changes to the caller's list do not affect this result.
        DuplicateKeys.AddRange(duplicateKeys);
    }

    #endregion
}
