/*
 * Rewrites XAML {Binding ...} expressions into the text of their ConverterParameter when that is
 * the only setting that counts, and leaves any other binding as it was. Replace runs the binding
 * regex, and ReplaceExpression decides the outcome for each match.
 */
using System.Text.RegularExpressions;
using System.Linq;

namespace SiMon_Common.Utility;

public static partial class XamlReplaceTagRegex
{
    const StringComparison _Invariant = StringComparison.InvariantCultureIgnoreCase;

    public static string Replace(string input)
    {
        Regex regexReplacer = ReplaceTagRegex();
        return regexReplacer.Replace(input, ReplaceExpression);
    }

    private static string ReplaceExpression(Match match)
    {
        string strFullReplace = match.Groups[0].Value;
        if(!match.Success) return strFullReplace;
        string strSegments = match.Groups[1].Value;

        if(string.IsNullOrWhiteSpace(strSegments)) return strFullReplace;
        // Group 1 holds everything up to the first closing brace, split on commas with the entries
        // trimmed.
        string[] splitSegments = strSegments.Split([','], StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
        if(splitSegments.Length == 0) return strFullReplace;

        Regex parameterRegex = ConverterParameterRegex();

        // Picks the first segment of the form ConverterParameter=value, and the pair keeps the
        // segment text for the Except below.
        var replace = splitSegments.Select(x => new SplitMatch(x, parameterRegex.Match(x))).FirstOrDefault(x => x.Match.Success);
        if(replace == null || !replace.Match.Success) return strFullReplace;

        Match replaceMatch = replace.Match;
        // The value after "=" is kept as it is, so "ConverterParameter= Hi" yields " Hi".
        string strBindingReplaced = replaceMatch.Groups[1].Value;
        // single - will get whatever
        if(splitSegments.Length == 1) return strBindingReplaced;
        // Except also drops duplicates, so two identical parameter segments leave nothing and the
        // whole match is returned, while "{Binding Path, ConverterParameter=X}" stays whole.
        var remaining = splitSegments.Except(new[] { replace.Split }).ToList();
        // contains TargetNullValue = can care about
        if(remaining.Count == 1 && remaining[0].Contains("TargetNullValue", StringComparison.InvariantCultureIgnoreCase)) return strBindingReplaced;
        // not known - return whole group
        return strFullReplace;
    }

    [GeneratedRegex("{Binding (.*?)}", RegexOptions.IgnoreCase)]
    private static partial Regex ReplaceTagRegex();

    [GeneratedRegex(@"^ConverterParameter\s*=(.*)$", RegexOptions.IgnoreCase)]
    private static partial Regex ConverterParameterRegex();

    private record SplitMatch(string Split, Match Match)
    { }
}
