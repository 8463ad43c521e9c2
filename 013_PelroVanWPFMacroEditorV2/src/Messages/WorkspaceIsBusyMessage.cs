/*
 * Message record reporting a workspace's busy flag, with message text defaulting to empty.
 */
namespace PelroVan.WPF.MacroEditorV2.Messages;

public record WorkspaceIsBusyMessage(PelroVan.WPF.MacroEditorV2.Interfaces.IEditorWorkspace Workspace,
  bool IsBusy,
  string Message = "");
