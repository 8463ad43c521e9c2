namespace RenreNo.WPF.Interfaces;

/// <summary>
/// A view model that runs a command when it is navigated to with one.
/// </summary>
public interface ICanExecuteCommandOnNavigation
{
}
