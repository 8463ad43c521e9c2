/*
 * Message record whose sole payload is an editor workspace manager.
 */
namespace PelroVan.WPF.MacroEditorV2.Messages;

public record SetWorkspaceManagerMessage(PelroVan.WPF.MacroEditorV2.Interfaces.IEditorWorkspaceManager Manager);
