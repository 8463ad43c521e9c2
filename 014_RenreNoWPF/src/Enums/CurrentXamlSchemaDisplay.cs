namespace RenreNo.WPF.Enums;

/// <summary>
/// Schema list shown grouped or as a plain list.
/// </summary>
public enum CurrentXamlSchemaDisplay
{
    List,
    Grouped,
}
