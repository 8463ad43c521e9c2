/*
 * Checks a name against an ASCII identifier pattern and, when the name fails it, rebuilds the
 * name. Any character that is not a letter, digit or underscore becomes an underscore, and an
 * underscore is added in front when the name starts with a digit. The character checks accept any
 * Unicode letter or digit, so non-ASCII letters are kept as they are.
 */
using System.Text;
using System.Text.RegularExpressions;

namespace SiMon_Common.Services;

using SiMon_Common.Interfaces.Services;

public partial class ClassNameSanitizer : IClassNameSanitizer
{
    public bool IsSanitizationNecessary(string name)
    {
        // Sanitize calls this first, so it also throws for null, empty or whitespace-only names.
        if (string.IsNullOrWhiteSpace(name))
            throw new InvalidOperationException("Class name cannot be null or empty");

        Regex regex = ClassNameRegex();
        return !regex.IsMatch(name);
    }

    public string Sanitize(string name)
    {
        if (!IsSanitizationNecessary(name)) return name;

        var sb = new StringBuilder();
        const char replacement = '_';

        char first = name[0];
        // Example: "9 lives" gets a leading underscore here and its space is replaced below,
        // giving "_9_lives". A first character such as '-' is replaced instead, so it needs no
        // prefix.
        if (IsValidClassNameCharacter(first) && !IsValidFirstClassNameCharacter(first)) sb.Append(replacement);

        IEnumerable<char> validCharacters = name.Select(
            x =>
            {
                if (IsValidClassNameCharacter(x)) return x;

                return replacement;
            }
        );

        foreach (char x in validCharacters) sb.Append(x);

        string sanitizedName = sb.ToString();
        return sanitizedName;
    }
    
    [GeneratedRegex("^[A-Za-z_][A-Za-z0-9_]*$")]
    private partial Regex ClassNameRegex();

    private static bool IsValidClassNameCharacter(char character)
    {
        if (char.IsLetterOrDigit(character)) return true;

        if (character == '_') return true;

        return false;
    }

    private static bool IsValidFirstClassNameCharacter(char character)
    {
        if (char.IsLetter(character)) return true;

        if (character == '_') return true;

        return false;
    }
}
