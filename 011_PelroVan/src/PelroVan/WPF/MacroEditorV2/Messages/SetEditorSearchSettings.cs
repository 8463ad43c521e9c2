using SiMon_Common.Interfaces;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Models.Search;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    /// <summary>
    /// This message can be sent to set the search options of the editor.
    /// </summary>
    /// <param Name="Options"> The search options to apply.</param>
    public record class SetEditorSearchSettings(PageSearchOptions Options) : IMessage;
}
