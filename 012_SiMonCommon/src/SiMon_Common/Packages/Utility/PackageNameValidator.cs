/*
 * Checks a package name in order: blank, then shorter than three characters, then the character
 * pattern. It returns the first failure as NotValid with its reason, or Valid.
 */
using System.Text.RegularExpressions;
using OneOf;

namespace SiMon_Common.Packages.Utility;

public static partial class PackageNameValidator
{
    public static PackageNameValidationResult IsValid(string name)
    {
        if (string.IsNullOrWhiteSpace(name))
            return new NotValid($"Package name cannot be empty");
        else if (name.Length < 3)
            return new NotValid($"Package name is too short (3+ characters required)");
        else if (!PackageNameRegex().IsMatch(name))
            return new NotValid("Invalid character in package name");

        return new Valid();
    }

    /// <summary>
    /// The first character must be a letter or underscore, and the rest must be letters or digits,
    /// in any case. For example, "_ab" and "Ab1" pass, while "a_b" and "1ab" fail.
    /// </summary>
    [GeneratedRegex("^[a-z_][a-z0-9]+$", RegexOptions.IgnoreCase)]
    private static partial Regex PackageNameRegex();
}

public record struct Valid;

public record NotValid(string Reason);

[GenerateOneOf]
public partial class PackageNameValidationResult : OneOfBase<Valid, NotValid>;
