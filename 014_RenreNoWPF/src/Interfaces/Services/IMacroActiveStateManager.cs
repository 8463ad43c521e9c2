using SiMon_Common.ReturnValues;
using RenreNo.WPF.Services;

namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// Stores the active states of the macros to a file and applies them again.
/// </summary>
public interface IMacroActiveStateManager
{
    Task<MacroStateApplyResults> LoadAndApplyMacroState();
    Task<SuccessOrError> StoreCurrentMacroState();
}
