/*
 * Validates names entered for macros, templates, formulas, rules, classes and files against static
 * regexes and supplies readable rule texts for display. Macro, template, formula and rule names
 * share one pattern, and every check rejects null, empty or whitespace-only input first.
 */
using RenreNo.WPF.Interfaces.Services;
using System.Text.RegularExpressions;

namespace RenreNo.WPF.Services;

internal class ValidItemNameService : IValidItemNameService
{
    public string GetValidMacroNameRule() => GetValidAssemblyItemNameRule();

    public string GetValidMacroTemplateNameRule() => GetValidAssemblyItemNameRule(); 
    
    public string GetValidFormulaNameRule() => GetValidAssemblyItemNameRule();

    public string GetValidRuleNameRule() => GetValidAssemblyItemNameRule();

    public string GetValidClassNameRule() => GetReadableValidClassNameRule();

    public bool IsValidClassName(string name)
    {
        if (string.IsNullOrWhiteSpace(name))
            return false;

        // "A1" passes and "1A" fails; a single letter such as "A" also fails, as the pattern needs
        // at least two characters.
        return _ClassNameRegex.IsMatch(name);
    }

    public bool IsValidFileName(string name)
    {
        if (string.IsNullOrWhiteSpace(name))
            return false;

        // The regex matches forbidden content, so any match means the name is invalid.
        return !_FilenameRegex.IsMatch(name);
    }

    public bool IsValidMacroName(string name)
    {
        if (string.IsNullOrWhiteSpace(name))
            return false;

        return IsValidAssemblyItemName(name);
    }

    public bool IsValidMacroTemplateName(string name)
    {
        if (string.IsNullOrWhiteSpace(name))
            return false;

        return IsValidAssemblyItemName(name);
    }

    public bool IsValidFormulaName(string name)
    {
        if (string.IsNullOrWhiteSpace(name))
            return false;

        return IsValidAssemblyItemName(name);
    }

    public bool IsValidRuleName(string name)
    {
        if (string.IsNullOrWhiteSpace(name))
            return false;

        return IsValidAssemblyItemName(name);
    }

    private static bool IsValidAssemblyItemName(string name)
    {
        // "my_macro2" passes; "my-macro" or "my macro" fails.
        return _AssemblyNameRegex.IsMatch(name);
    }

    private static string GetValidAssemblyItemNameRule() => "Only letters (A-Z, a-z), numbers (0-9) and underscores (_)";

    private static string GetReadableValidClassNameRule() => "Only letters (A-Z, a-z), numbers (0-9) and underscores (_) and the first character needs to be a letter";

    private static readonly Regex _AssemblyNameRegex = new("^[A-Za-z0-9_]+$");

    private static readonly Regex _ClassNameRegex = new("^[A-Za-z][A-Za-z0-9_]+$");

    /// <summary>
    /// Matches, case-insensitively, reserved device names such as CON or LPT1 with an optional
    /// extension, names of only dots, control or listed punctuation characters, and any dot or
    /// space anywhere, so "a.txt" counts as invalid.
    /// </summary>
    private static readonly Regex _FilenameRegex = new("(^(PRN|AUX|NUL|CON|COM[1-9]|LPT[1-9]|(\\.+)$)(\\..*)?$)|(([\\x00-\\x1f\\\\?*:\";|/<>])+)|(([\\. ]+))", RegexOptions.IgnoreCase);
}
