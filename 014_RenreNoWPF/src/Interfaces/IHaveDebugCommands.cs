using System.Windows.Input;
using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Interfaces;

/// <summary>
/// A view model offering commands for the debug menu.
/// </summary>
public interface IHaveDebugCommands
{
    Dictionary<DebugCommandType, ICommand> GetDebugCommands();
}
