/*
 * Immutable message record whose sole payload is one ChangeEditorWorkspaceData value.
 */
namespace PelroVan.WPF.MacroEditorV2.Messages;

public record ChangeWorkspaceMessage(PelroVan.WPF.MacroEditorV2.Models.ChangeEditorWorkspaceData Data);
