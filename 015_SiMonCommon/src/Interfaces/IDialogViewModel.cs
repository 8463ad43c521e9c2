namespace SiMon_Common.Interfaces;

/// <summary>
/// Marker for view models shown as dialogs.
/// </summary>
public interface IDialogViewModel
{
}
