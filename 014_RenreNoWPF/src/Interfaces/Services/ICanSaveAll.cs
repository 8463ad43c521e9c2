namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// An editor that saves all its items (Ctrl+Shift+S).
/// </summary>
public interface ICanSaveAll
{
    Task SaveAll();
}
