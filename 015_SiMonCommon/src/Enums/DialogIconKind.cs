namespace SiMon_Common.Enums;

/// <summary>
/// The icon a dialog shows.
/// </summary>
public enum DialogIconKind
{
    QuestionMark,
    Warning
}
