namespace RenreNo.WPF.Enums;

/// <summary>
/// How the search text is matched.
/// </summary>
public enum TextSearchMode
{
    Default,
    CaseSensitive,
    Regex,
}
