#nullable enable

using SiMon_Classes;
using System.Collections.Generic;
using System.Linq;

namespace SiMon_Common.Packages.Conflicts;

/// <summary>
///     A conflict for when a package has the same image identifier as an existing cached image
/// </summary>
[ExpectedResolutions(typeof(RenameImageIdentifierResolution))]
public sealed class DuplicateImageIdentifier : Conflict
{
    /// <summary>
    ///     The identifiers that are already in use in the cache
    /// </summary>
    public List<string> IdentifierInUse { get; } = [];

    /// <summary>
    /// The identifiers are copied into this conflict's own list, so later changes to the source
    /// sequence do not show here.
    /// </summary>
    public DuplicateImageIdentifier(clsBilder packageImage, clsBilder cachedImage, IEnumerable<string> identifierInUse)
    {
        IdentifierInUse.AddRange(identifierInUse);
        PackageImage = packageImage;
        CachedImage = cachedImage;
    }

    /// <summary>
    ///     The image from the package that triggered the conflict
    /// </summary>
    public clsBilder PackageImage { get; }

    /// <summary>
    ///     The image stored on the local cache that has a duplicate identifier
    /// </summary>
    public clsBilder CachedImage { get; }
}
