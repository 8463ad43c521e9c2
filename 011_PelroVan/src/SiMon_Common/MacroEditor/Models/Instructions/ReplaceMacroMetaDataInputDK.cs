/*
 * Immutable instruction that bundles a macro item, an input IO item and a replacement string.
 */
using PelroVan.WPF.MacroEditorV2.Models;

namespace SiMon_Common.MacroEditor.Models.Instructions;

public class ReplaceMacroMetaDataInputDK(MacroItemData macroItem, IOItemData inputIO, string replaceValue) : Instruction
{
    public MacroItemData MacroItem { get; } = macroItem;

    public IOItemData InputIO { get; } = inputIO;

    public string ReplaceValue { get; } = replaceValue;
}
