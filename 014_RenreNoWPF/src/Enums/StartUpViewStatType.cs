namespace RenreNo.WPF;

/// <summary>
/// Kinds of statistic shown on the start view.
/// </summary>
public enum StartUpViewStatType
{
}
