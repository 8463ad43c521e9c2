/*
 * Finds, checks for and strips bracketed tags such as [Name] or [#42] in text. FindTags pulls tag
 * names out through a named regex group. ContainsTag and RemoveTagIfExists work on one literal
 * tag, and RemoveTags clears every bracket token the pattern accepts.
 */
using SiMon_Common.Models;

using System.Text.RegularExpressions;

namespace SiMon_Common.Utility;

public static partial class TagFinder
{
    private static readonly Regex _TagFinderRegex = FindTagsRegex();
    private static readonly Regex _RemoveTagsRegex = RemoveTagsRegex();

    public static List<string> FindTags(string input)
    {
        // Null, empty or whitespace input yields an empty list.
        if(string.IsNullOrWhiteSpace(input)) return [];

        List<string> lstTags = [];
        if(_TagFinderRegex.IsMatch(input))
        {
            MatchCollection mc = _TagFinderRegex.Matches(input);
            foreach(Match match in mc)
            {
                // The Tag group excludes the brackets, so "a [Build] [#7]" gives Build and #7.
                string strTag = match.Groups["Tag"].Value;
                lstTags.Add(strTag);
            }
        }
        return lstTags;
    }

    public static TagFinderResult GetTagFinderResult(string input)
    {
        List<string> lstTags = FindTags(input);
        return new TagFinderResult(lstTags);
    }

    public static bool ContainsTag(string input, string tag)
    {
        // The tag is trimmed and then bracketed, so " x " matches [X] case-insensitively.
        string strTrimmed = tag.Trim();
        string strSearch = $"[{strTrimmed}]";
        return input.Contains(strSearch, StringComparison.OrdinalIgnoreCase);
    }

    public static bool ContainsAnyTag(string input, params string[] tags)
    {
        foreach(string strTag in tags)
        {
            if(ContainsTag(input, strTag)) return true;
        }
        return false;
    }

    public static string RemoveTagIfExists(string input, string tag)
    {
        string strTrimmed = tag.Trim();
        string strSearch = $"[{strTrimmed}]";
        // string.Replace here is ordinal and case-sensitive, unlike ContainsTag, and it removes
        // every occurrence.
        return input.Replace(strSearch, "");
    }

    public static string RemoveTags(string input)
    {
        // Whitespace-only input comes back empty, not unchanged.
        if(string.IsNullOrWhiteSpace(input)) return "";
        if(!_RemoveTagsRegex.IsMatch(input)) return input;
        return _RemoveTagsRegex.Replace(input, "");
    }

    [GeneratedRegex(@"(\[#?[A-Za-z0-9 :_\.\(\)]+\])", RegexOptions.IgnoreCase, "en-DE")]
    private static partial Regex RemoveTagsRegex();

    [GeneratedRegex(@"\[(?<Tag>#?[A-Za-z0-9 :_\.\(\)]+)\]")]
    private static partial Regex FindTagsRegex();
}
