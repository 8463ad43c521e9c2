namespace SiMon_Common.Enums;

/// <summary>
/// The colour theme of an app; Undefined when none was chosen.
/// </summary>
public enum CurrentAppTheme
{
    Undefined,
    Dark
}
