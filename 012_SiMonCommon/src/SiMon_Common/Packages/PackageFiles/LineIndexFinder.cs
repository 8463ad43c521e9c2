/*
 * Finds the block of a file's lines that lies between a start marker and an end marker. Each
 * marker is either a case-insensitive regex or a case-insensitive substring, depending on the
 * export settings. The start search scans forward and the end search scans backward, so the block
 * runs from just after the first start match to just before the last end match.
 */
using System.Text.RegularExpressions;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.PackageFiles;

public class LineIndexFinder
{
    private readonly string _StartPattern;
    private readonly string _EndPattern;

    private readonly Regex? _StartPatternRegex;
    private readonly Regex? _EndPatternRegex;

    public LineIndexFinder(PackageContentExportInformation itemType)
    {
        _StartPattern = itemType.StartPattern;
        if (itemType.StartPatternIsRegex)
            _StartPatternRegex = new Regex(_StartPattern, RegexOptions.IgnoreCase);

        _EndPattern = itemType.EndPattern;
        if (itemType.EndPatternIsRegex)
            _EndPatternRegex = new Regex(_EndPattern, RegexOptions.IgnoreCase);
    }

    public int GetStartIndex(string[] lines)
    {
        for (var index = 0; index <= lines.Length - 1; index++)
        {
            var line = lines[index];
            if (!LineMatchesStartExpression(line)) continue;

            return index + 1;
        }

        return 0;
    }

    public int GetEndIndex(string[] lines)
    {
        for (var index = lines.Length - 1; index >= 0; index--)
        {
            var line = lines[index];
            if (!LineMatchesEndExpression(line)) continue;

            // Example: for the lines start, a, b, end, the end marker at index 3 gives 2; with a
            // start result of 1 the block is a and b.
            return index - 1;
        }

        return 0;
    }

    private bool LineMatchesStartExpression(string line)
    {
        if (_StartPatternRegex is not null)
        {
            return _StartPatternRegex.IsMatch(line);
        }

        return LineContains(line, _StartPattern);
    }

    private bool LineMatchesEndExpression(string line)
    {
        if (_EndPatternRegex is not null)
        {
            return _EndPatternRegex.IsMatch(line);
        }

        return LineContains(line, _EndPattern);
    }

    private static bool LineContains(string line, string pattern)
        => line.Contains(pattern, StringComparison.InvariantCultureIgnoreCase);
}
