/*
 * Message record pairing a workspace with whether a second bar is present.
 */
namespace PelroVan.WPF.MacroEditorV2.Messages;

public record ChangeFlyoutMarginMessage(PelroVan.WPF.MacroEditorV2.Interfaces.IEditorWorkspace Workspace, bool HasSecondBar);
