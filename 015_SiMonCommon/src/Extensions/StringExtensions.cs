/*
 * String helpers that strip every whitespace character or replace a separator.
 */
namespace SiMon_Common.Extensions;

public static class StringExtensions
{
    public static string RemoveAllWhitespace(this string input) => string.Concat(input.Where(x => !char.IsWhiteSpace(x)));

    public static string ReplacePathSeparators(this string input, string replacement, string separator = null)
    {
        // Path.PathSeparator divides entries of a path list, such as ';' on Windows, not
        // directories within one path.
        separator ??= Path.PathSeparator.ToString();
        return input.Replace(separator, replacement);
    }
}
