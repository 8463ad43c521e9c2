namespace SiMon_Common.Models;

/// <summary>
/// A tag attached to a file to create.
/// </summary>
public record Tag(string Name);

/// <summary>
/// The tags found in a text.
/// </summary>
public record TagFinderResult(List<string> Tags)
{
    public bool HasTags => Tags.Count > 0;

    /// <summary>
    /// Compares like TagFinder.ContainsTag: trimmed and ignoring case.
    /// </summary>
    public bool HasTag(string tag) => Tags.Any(x => string.Equals(x.Trim(), tag.Trim(), StringComparison.OrdinalIgnoreCase));
}
