namespace SiMon_Common.Interfaces;

/// <summary>
/// Marker for view models shown as dialogs.
/// </summary>
public interface IDialogViewModel
{
}

/// <summary>
/// A dialog view model that hands its result to whoever opened it: InputAccepted with the result, or InputCancelled.
/// </summary>
public interface IDialogViewModel<T> : IDialogViewModel
{
    event EventHandler<T>? InputAccepted;

    event EventHandler? InputCancelled;
}
