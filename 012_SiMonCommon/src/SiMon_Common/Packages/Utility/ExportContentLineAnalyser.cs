/*
 * Recognises marker comments in single lines of exported content: XML comments carrying tags, a
 * description or a do-not-override flag, and an apostrophe comment at the end of a line flagging a
 * macro. Each method rejects null or whitespace lines before running a source-generated,
 * case-insensitive regular expression. None of the patterns is anchored at the start, so a marker
 * may follow other text on the same line.
 */
using System.Diagnostics.CodeAnalysis;
using System.Text.RegularExpressions;

namespace SiMon_Common.Packages.Utility;

public static partial class ExportContentLineAnalyser
{
    private const string _TagsGroup = "tags";
    private const string _DescriptionGroup = "description";

    /// <summary>
    /// Example: "&lt;!-- Tags: a; b ;;c --&gt;" captures " a; b ;;c " and yields a, b and c,
    /// because the split drops empty pieces and trims each one. A capture of only separators, such
    /// as ";;", still returns true with an empty list, and tags is never null, even when the method
    /// returns false.
    /// </summary>
    public static bool TryGetTags(string line, out List<string> tags)
    {
        tags = new List<string>();

        if (string.IsNullOrWhiteSpace(line))
            return false;

        var match = TagLineRegex().Match(line);

        if (!match.Success)
            return false;

        if (!match.Groups.TryGetValue(_TagsGroup, out var tagsGroup))
            return false;

        var tagsList = tagsGroup.Value;

        if (string.IsNullOrWhiteSpace(tagsList))
            return false;

        string[] splitTagsList = tagsList.Split(';', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);

        tags.AddRange(splitTagsList);

        return true;
    }

    /// <summary>
    /// On failure, description is string.Empty rather than null. The captured text is trimmed, so
    /// "&lt;!-- description:  Shows totals --&gt;" yields "Shows totals".
    /// </summary>
    public static bool TryGetDescription(string line, [NotNullWhen(true)] out string? description)
    {
        description = string.Empty;

        if (string.IsNullOrWhiteSpace(line))
            return false;

        var match = DescriptionLineRegex().Match(line);

        if (!match.Success)
            return false;

        if (!match.Groups.TryGetValue(_DescriptionGroup, out var descriptionGroup))
            return false;

        var descriptionText = descriptionGroup.Value;

        if (string.IsNullOrWhiteSpace(descriptionText))
            return false;

        description = descriptionText.Trim();
        
        return !string.IsNullOrWhiteSpace(description);
    }

    public static bool TryGetDoNotOverrideXaml(string line)
    {
        if (string.IsNullOrWhiteSpace(line))
            return false;

        return DoNotOverrideXamlLineRegex().IsMatch(line);
    }

    public static bool TryGetDoNotOverrideMacro(string line)
    {
        if (string.IsNullOrWhiteSpace(line))
            return false;

        return DoNotOverrideMacroLineRegex().IsMatch(line);
    }

    /// <summary>
    /// The capture is greedy, here and in the description pattern, so on a line with more than one
    /// "--&gt;" the captured text runs up to the last one.
    /// </summary>
    [GeneratedRegex(@"\s*\<!--\s*tags:(?<tags>.*)--\>\s*", RegexOptions.IgnoreCase)]
    private static partial Regex TagLineRegex();

    [GeneratedRegex(@"\s*\<!--\s*description:(?<description>.*)--\>\s*", RegexOptions.IgnoreCase)]
    private static partial Regex DescriptionLineRegex();

    /// <summary>
    /// Whitespace is allowed around the keyword, so "&lt;!--donotoverride--&gt;" matches as well.
    /// </summary>
    [GeneratedRegex(@"\s*\<!--\s*donotoverride\s*--\>\s*", RegexOptions.IgnoreCase)]
    private static partial Regex DoNotOverrideXamlLineRegex();

    /// <summary>
    /// Only this pattern ends with $, so the apostrophe marker must close the line; a single
    /// trailing newline is allowed, but no other text may follow it.
    /// </summary>
    [GeneratedRegex(@"\s*'\s*donotoverride$", RegexOptions.IgnoreCase)]
    private static partial Regex DoNotOverrideMacroLineRegex();
}
