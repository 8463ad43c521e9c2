namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// An editor that saves the item it shows (Ctrl+S).
/// </summary>
public interface ICanSaveCurrent
{
    Task SaveCurrent();
}
