using CommunityToolkit.Mvvm.Messaging;

namespace PelroVan.WPF.MacroEditorV2.Messages;

/// <summary>
/// Message that asks the activity view to open / select the log flyout.
/// </summary>
public record OpenActivityLogMessage(bool CloseAllFlyouts = false);
