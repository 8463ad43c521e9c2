/*
 * Strips package regions out of XAML resource text with regular expressions. A region is
 * everything between the start and end comment markers carrying the package name. Removing all
 * regions first collects the names from the start markers, then removes each name in turn.
 */
using SiMon_Classes;
using System.Text.RegularExpressions;

namespace SiMon_Common.Packages.Cleaner;

public static partial class GlobalXamlResourcePackageCleaner
{
    public static string FindAndRemoveAllPackageRegions(
        string codeString,
        IProgress<clsDateString> progress)
    {
        if (string.IsNullOrWhiteSpace(codeString))
            return codeString;

        var packageIdentifiers = FindAllPackageRegions(codeString);
        foreach (var packageIdentifier in packageIdentifiers)
        {
            codeString = FindAndRemovePackageRegion(codeString, packageIdentifier, progress);
        }
        return codeString;
    }

    public static string FindAndRemovePackageRegion(
        string codeString,
        string packageIdentifier,
        IProgress<clsDateString> progress)
    {
        if (string.IsNullOrWhiteSpace(codeString))
            return codeString;

        if (string.IsNullOrWhiteSpace(packageIdentifier))
            return codeString;

        string result = codeString;

        // The name is regex-escaped. The greedy [\s\S]* runs from the first start marker to the
        // last end marker for that name, and the surrounding whitespace is consumed too.
        var regex = RegionRegex(packageIdentifier);
        if (regex.IsMatch(codeString))
        {
            // The whole match, whitespace included, becomes two newlines, so the text around the
            // removed region stays separated by a blank line.
            result = regex.Replace(codeString, Environment.NewLine + Environment.NewLine);
            progress.Report("Removed old common macro code for package " + packageIdentifier);
        }
        return result;
    }

    private static IEnumerable<string> FindAllPackageRegions(string codeString)
    {
        var regex = PackageRegionStartRegex();
        var matches = regex.Matches(codeString);

        if (matches.Count == 0)
            return [];

        return matches.Select(x => x.Groups[1].Value);
    }

    /// <summary>
    /// Only names made of word characters are captured, so a region whose name contains a hyphen or
    /// a space is not collected.
    /// </summary>
    private const string _FindAllRegionsRegex = @"[\s]*<!--#region ""(\w+)""-->";
    [GeneratedRegex(_FindAllRegionsRegex)]
    private static partial Regex PackageRegionStartRegex();
    private const string _RegionRegexForSinglePackageFormat =
        @"[\s]*<!--#region ""{0}""-->([\s\S]*)<!--#endregion ""{0}""-->[\s]*";
    private static Regex RegionRegex(string packageName)
    {
        var pattern = string.Format(_RegionRegexForSinglePackageFormat, Regex.Escape(packageName));
        return new Regex(pattern);
    }
}
