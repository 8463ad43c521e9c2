/*
 * A list of version histories that records which entry holds the highest version at construction.
 */
namespace SiMon_Common.Packages.Models;

public class VersionHistoryCollection : List<VersionHistory>
{
    public string LatestVersion { get; set; } = string.Empty;
    public VersionHistoryCollection()
    {
    }
    public VersionHistoryCollection(IEnumerable<VersionHistory> items)
    {
        AddRange(items);
        // Computed only here: later Add calls do not update it. Numeric ordering makes "1.10"
        // newer than "1.9", an unparsable version throws, and an empty input gives an empty
        // string.
        LatestVersion = items.OrderByDescending(x => x.ParsedVersion).FirstOrDefault()?.Version ?? string.Empty;
    }
}
