using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;

namespace PelroVan.WPF.MacroEditorV2.Messages;

/// <summary>
/// Message that asks the editor workspace viewmodel to open / select the specified menu type
/// </summary>
/// <param name="MenuType">Menu type to select</param>
public record OpenEditorItemFlyoutMessage(EditorItemFlyoutMenuType MenuType, bool OpenIfClosed = true);

/// <summary>
/// Message that request that all fly outs of a editor that are opened are closed.
/// </summary>
/// <param name="CloseWithoutAnyChecks">Doesn't run any checks before closing and it will also override if it can close.
/// It will close without asking. This is currently meant for when deleting the editor (saving an editor) in the workspace</param>
public record CloseEditorItemFlyoutMessage(bool CloseWithoutAnyChecks = false);
