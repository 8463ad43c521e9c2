/*
 * Record message carrying one MacroLimitData value to its recipients.
 */
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    public record class ShowMacroOccuranceDetailsMessage(MacroLimitData Data);
}
