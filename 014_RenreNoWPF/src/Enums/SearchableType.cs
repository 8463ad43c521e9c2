namespace RenreNo.WPF.Enums;

/// <summary>
/// Kinds of cache items the search looks through.
/// </summary>
public enum SearchableType
{
    CommonMacroCode,
    DataKonfigs,
    Formulas,
    Images,
    Macros,
    MacroTemplates,
    Pages,
    Rules,
    Users,
    XamlSchemas,
}
