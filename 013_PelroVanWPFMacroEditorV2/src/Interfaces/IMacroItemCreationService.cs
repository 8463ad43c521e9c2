/*
 * Contract that builds a MacroItem from a clsMacroVorlage template.
 */
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    public interface IMacroItemCreationService
    {
        MacroItem Create(clsMacroVorlage template);
    }
}
