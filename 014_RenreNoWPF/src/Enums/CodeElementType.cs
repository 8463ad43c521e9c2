namespace RenreNo.WPF.Enums;

/// <summary>
/// Code elements found in macro code.
/// </summary>
public enum CodeElementType
{
    Function,
    Sub,
    Class,
    Struct,
}
