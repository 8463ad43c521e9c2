/*
 * Strips identifier-tagged #Region blocks from macro code text. Identifiers are read from every
 * closing marker in the input. Each identifier is then turned into a start-to-end block pattern,
 * and its matches are replaced by two newlines. Progress is reported once per identifier that
 * actually matched.
 */
using SiMon_Classes;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;

namespace SiMon_Common.Packages.Cleaner;

public static partial class CommonMacroCodePackageCleaner
{
    /// <summary>
    /// The identifier fills both markers, so a block matches only when its start and end carry the
    /// same name. The lazy body stops at the first such end marker, and surrounding whitespace is
    /// consumed with the block.
    /// </summary>
    private static readonly string _RegionRegexFormat = @"[\s]*#Region ""{0}""([\s\S]*?)#End Region '""{0}""[\s]*";

    public static string FindAndRemoveAllPackageRegions(string codeString, IProgress<clsDateString> progress)
    {
        if (string.IsNullOrWhiteSpace(codeString)) return codeString;
        IEnumerable<string> foundPackageIdentifiers = FindAllPackageRegions(codeString);
        foreach (string identifier in foundPackageIdentifiers)
        {
            codeString = FindAndRemovePackageRegion(codeString, identifier, progress);
        }
        return codeString;
    }

    public static string FindAndRemovePackageRegion(string codeString, string packageIdentifier, IProgress<clsDateString> progress)
    {
        if (string.IsNullOrWhiteSpace(codeString)) return codeString;
        if (string.IsNullOrWhiteSpace(packageIdentifier)) return codeString;
        var returnString = codeString;
        Regex regex = RegionRegex( packageIdentifier );
        if (regex.IsMatch(codeString))
        {
            returnString = regex.Replace(codeString, Environment.NewLine + Environment.NewLine);
            progress.Report($"Removed old common macro code for package {packageIdentifier}");
        }
        return returnString;
    }

    private static IEnumerable<string> FindAllPackageRegions(string codeString)
    {
        Regex regex = PackageRegionEndRegex();
        MatchCollection matches = regex.Matches(codeString);
        if (matches.Count == 0) return [];
        // Group 1 is the \w+ name. Duplicates are kept, so a repeated identifier gets a second
        // pass, which finds nothing and reports nothing because Replace already removed all its
        // blocks.
        return matches.Select(x => x.Groups[1].Value);
    }

    [GeneratedRegex(@"#End Region '""(\w+)""")]
    private static partial Regex PackageRegionEndRegex();

    private static Regex RegionRegex(string packageName)
    {
        var regexString = string.Format(_RegionRegexFormat, packageName);
        return new Regex(regexString);
    }
}
