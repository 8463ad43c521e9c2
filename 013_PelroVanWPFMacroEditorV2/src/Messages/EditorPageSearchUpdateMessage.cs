/*
 * Message record carrying an active flag together with page search options.
 */
namespace PelroVan.WPF.MacroEditorV2.Messages;

public record EditorPageSearchUpdateMessage(bool IsActive, PelroVan.WPF.MacroEditorV2.Models.Search.PageSearchOptions PageSearchOptions);
