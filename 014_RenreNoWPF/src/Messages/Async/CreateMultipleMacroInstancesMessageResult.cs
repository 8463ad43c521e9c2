using SiMon_Classes;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Messages.Async;

/// <summary>
/// The macros created from a template, or a cancel.
/// </summary>
public class CreateMultipleMacroInstancesMessageResult(clsMacroVorlage? template, PreviewParams? previewParams, List<clsMacro>? macroInstances)
{
    public clsMacroVorlage? Template { get; } = template;
    public PreviewParams? PreviewParams { get; } = previewParams;
    public List<clsMacro>? MacroInstances { get; } = macroInstances;
    public bool Cancelled { get; init; }
}
