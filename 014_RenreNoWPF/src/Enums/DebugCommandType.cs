namespace RenreNo.WPF.Enums;

/// <summary>
/// Commands a view model offers in the debug menu.
/// </summary>
public enum DebugCommandType
{
    AddItem,
}
