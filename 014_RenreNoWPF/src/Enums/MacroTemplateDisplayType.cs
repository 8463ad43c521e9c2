namespace RenreNo.WPF.Enums;

/// <summary>
/// Which macro templates the list shows.
/// </summary>
public enum MacroTemplateDisplayType
{
    AllTemplates,
    TemplatesWithMeta,
    TemplatesWithoutMeta,
}
