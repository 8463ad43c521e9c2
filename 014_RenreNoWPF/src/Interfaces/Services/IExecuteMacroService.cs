/*
 * Runs one macro or all macros of a template, each given either as an object or by its SName,
 * together with a trigger string.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// Runs macros on the host.
/// </summary>
public interface IExecuteMacroService
{
    bool IsSupported { get; }
    Task ExecuteAllMacros(string templateSName, string trigger);
    Task ExecuteAllMacros(clsMacroVorlage template, string trigger);
    Task ExecuteMacro(string macroSName, string trigger);
    Task ExecuteMacro(clsMacro macro, string trigger);
}
