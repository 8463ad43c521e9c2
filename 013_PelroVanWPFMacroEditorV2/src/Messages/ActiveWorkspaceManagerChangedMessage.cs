/*
 * Message record that carries the workspace manager that has become active.
 */
using PelroVan.WPF.MacroEditorV2.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Messages;

public record ActiveWorkspaceManagerChangedMessage(IEditorWorkspaceManager WorkspaceManager);
