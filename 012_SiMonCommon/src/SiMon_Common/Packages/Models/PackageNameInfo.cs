/*
 * Holds a package name and version and converts between them and package file names of the form
 * name_major.minor.simonpackage. GetFileName writes that form, and TryParsePackageName reads it
 * back from a file or a bare name with a regular expression and Version.TryParse, returning false
 * instead of throwing on any name that does not fit.
 */
using System.Text.RegularExpressions;

namespace SiMon_Common.Packages.Models;

public partial class PackageNameInfo
{
    public PackageNameInfo(string packageName, Version version)
    {
        PackageName = packageName;
        Version = version;
    }

    public string PackageName { get; set; }
    public Version Version { get; set; }


    public string GetFileName()
    {
        string title = "unknown-name";
        string version = "nn";
        if (!string.IsNullOrWhiteSpace(PackageName))
            title = PackageName;
        if (Version is not null)
            version = Version.ToString();


        return $"{title}_{version}.simonpackage";
    }

    public static bool TryParsePackageName(FileInfo file, [System.Diagnostics.CodeAnalysis.NotNullWhen(true)] out PackageNameInfo? result)
    {
        var name = file.Name;
        // Only the last extension is stripped: "core_1.2.simonpackage" becomes "core_1.2", but a
        // bare "core_1.2" becomes "core_1", which does not match and returns false.
        var filename = Path.GetFileNameWithoutExtension(name);
        return TryParsePackageName(filename, out result);

    }

    /// <summary>
    /// The greedy name part backtracks to the last underscore followed by digits, a dot and digits,
    /// so "my_pkg_1.2" gives "my_pkg" and "1.2"; the pattern is not anchored, so "core_1.2.3"
    /// yields version "1.2" and "my pkg_1.2" yields the name "pkg".
    /// </summary>
    [GeneratedRegex(@"(?<packagename>\S+)_(?<version>[0-9]+\.[0-9]+)")]
    private static partial Regex PackageNameRegex();
    /// <summary>
    /// Holds the generated regex instance once, so each parse reuses it.
    /// </summary>
    private static readonly Regex _PackageNameRegex = PackageNameRegex();
    public static bool TryParsePackageName(string? filename, [System.Diagnostics.CodeAnalysis.NotNullWhen(true)] out PackageNameInfo? result)
    {
        result = null;
        if (string.IsNullOrWhiteSpace(filename))
            return false;

        var match = _PackageNameRegex.Match(filename);
        if (!match.Success)
            return false;
        if (match.Groups.Count < 3)
            return false;

        var packageName = match.Groups["packagename"]?.Value;
        var versionString = match.Groups["version"]?.Value;
        if (string.IsNullOrWhiteSpace(packageName))
            return false;
        if (string.IsNullOrWhiteSpace(versionString))
            return false;

        // A component too large for an int, such as "99999999999.1", makes TryParse fail and the
        // method returns false.
        if (!Version.TryParse(versionString, out var version) || version is null)
            return false;

        result = new PackageNameInfo(packageName, version);
        return true;
    }
}
