namespace RenreNo.WPF.Interfaces;

/// <summary>
/// An editor that can tell whether it holds edits not yet saved.
/// </summary>
public interface ICanSave
{
    bool HasUnsavedContent();
}
