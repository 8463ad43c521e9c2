namespace SiMon_Common.Enums;

/// <summary>
/// The icon next to a menu entry.
/// </summary>
public enum MenuIconKind
{
    None
}
