/*
 * Immutable instruction that copies the name, description and template name out of a MacroItemData
 * and also keeps that item itself as DataItem.
 */
using PelroVan.WPF.MacroEditorV2.Models;

namespace SiMon_Common.MacroEditor.Models.Instructions;

public class CreateMacro : Instruction
{
    public CreateMacro(MacroItemData macroData)
    {
        MacroSName = macroData.MacroSName;
        // Falls back to the macro's name when ItemDescription is null.
        MacroDescription = macroData.ItemDescription ?? macroData.MacroSName;
        MacroTemplateSName = macroData.MacroTemplateSName;

        DataItem = macroData;
    }

    public string MacroSName { get; }

    public string MacroDescription { get; }

    public string MacroTemplateSName { get; }

    
    public MacroItemData DataItem { get; }
}
