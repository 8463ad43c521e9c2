/*
 * One version of a package with its change comments, stored as text and parsed on demand.
 */
namespace SiMon_Common.Packages.Models;

public class VersionHistory
{
    public string Version { get; set; } = string.Empty;
    public List<string> Comments { get; set; } = [];

    public VersionHistory() { }
    public VersionHistory(string version, IEnumerable<string>? comments = null)
    {
        Version = version;
        if (comments is not null)
            Comments.AddRange(comments);
    }
    public VersionHistory(Version version, IEnumerable<string>? comments = null)
    {
        Version = version.ToString();
        if (comments is not null)
            Comments.AddRange(comments);
    }

    /// <summary>
    /// Parsed on every access; it throws for the default empty string or for text Version.Parse
    /// rejects, such as a single number like "1".
    /// </summary>
    public Version ParsedVersion => System.Version.Parse(Version);
}
