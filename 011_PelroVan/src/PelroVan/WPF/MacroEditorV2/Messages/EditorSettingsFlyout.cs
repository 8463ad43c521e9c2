using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Messages;

/// <summary>
/// Message that asks the editor workspace viewmodel to open / select the specified menu type
/// </summary>
/// <param name="MenuType">Menu type to select</param>
public record OpenEditorSettingsFlyoutMessage(EditorSettingsFlyoutMenuType MenuType, object? Payload = null);

/// <summary>
/// Message that request that all settings flyout are closed.
/// </summary>
/// <param name="CloseWithoutAnyChecks">Doesn't run any checks before closing and it will also override if it can close.
/// It will close without asking. This is currently meant for when deleting the editor (saving an editor) in the workspace</param>
public record CloseEditorSettingsFlyoutMessage(bool CloseWithoutAnyChecks = false);

/// <summary>
/// Extensions that are helpful when working with editor flyouts
/// </summary>
public static class MessengerExtensions
{
    /// <summary>
    /// Opens the page properties flyout and selects specific page
    /// </summary>
    /// <param name="messenger"></param>
    /// <param name="page"></param>
    public static void OpenPagePropertiesFlyout(this IMessenger messenger, EditorPage page)
    {
        // The page goes in the untyped payload, so the page properties panel must cast it back to
        // EditorPage.
        messenger.Send(new OpenEditorSettingsFlyoutMessage(EditorSettingsFlyoutMenuType.PageProperties, page));
    }

    /// <summary>
    /// Opens the item limit flyout and selects the specific macro file (limit file)
    /// </summary>
    /// <param name="messenger"></param>
    /// <param name="data"></param>
    public static void OpenItemLimitFlyout(this IMessenger messenger, MacroLimitData data)
    {
        // The payload is a MacroLimitData here, so the item limits panel must expect that type and
        // not a page.
        messenger.Send(new OpenEditorSettingsFlyoutMessage(EditorSettingsFlyoutMenuType.ItemLimits, data));
    }

    /// <summary>
    /// Opens the search flyout and moves the focus to the search textbox / watermark control
    /// </summary>
    /// <param name="messenger"></param>
    public static void OpenSearch(this IMessenger messenger)
    {
        // No payload; the search panel opens with nothing preselected.
        messenger.Send(new OpenEditorSettingsFlyoutMessage(EditorSettingsFlyoutMenuType.Search));
    }

    /// <summary>
    /// Closes all settings flyouts that are opened 
    /// </summary>
    /// <param name="messenger"></param>
    public static void CloseSettingsFlyouts(this IMessenger messenger)
    {
        // False keeps the usual checks, so an open panel can still refuse or ask before it closes.
        messenger.Send(new CloseEditorSettingsFlyoutMessage(false));
    }
}
