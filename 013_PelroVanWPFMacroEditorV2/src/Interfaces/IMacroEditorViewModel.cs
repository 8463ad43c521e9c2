using CommunityToolkit.Mvvm.Messaging;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using PelroVan.WPF.Messages.Async;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.Interfaces;

/// <summary>
/// Provides read access to the state of the editor. Required by flyout menus so that they can access current editor properties
/// </summary>
public interface IMacroEditorViewModel : 
    IRecipient<SaveCurrentConfigurationMessage>,
    IRecipient<KeyPressMessageAsync>,
    IRecipient<InitialiseEditorCacheMessage>
{
    /// <summary>
    /// Cached data
    /// </summary>
    public clsCacheBase Cache { get; }

    /// <summary>
    /// Gets or sets privilege settings. This is static because the macro editor controls are used both by SiMon and the Desktop App
    /// which have different methods of authentication which means privileges need to be able to be set by the <see cref="PelroVan.WPF.DesktopAppMacroEditor"/>.
    /// </summary>
    public static EditorPrivileges EditorPrivileges { get; set; } = EditorPrivileges.Basic;

    /// <summary>
    /// User profile for the current user
    /// </summary>
    public clsUserProfile Profile { get; }

    /// <summary>
    /// Websocket for connection with SiMon server - this will be null (c. 99.99% of the time)
    /// until the macro editor has finished initialising.)
    /// </summary>
    public IWebsocket? Websocket { get; }
    
    /// <summary>
    /// Service providing methods for displaying message boxes etc.
    /// </summary>
    ISimonDialogService DialogService { get; }

    /// <summary>
    /// Window context message service
    /// </summary>
    IMessenger ControlMessenger { get; }
    
    /// <summary>
    /// Provides access to the cache of editor user controls pertaining to the current editor.
    /// </summary>
    IMacroEditorCacheService CacheService { get; }

    /// <summary>
    /// Provides the underlying data model and a method execution service for the Item flyout menu.
    /// </summary>
    IEditorItemFlyoutMenuViewModel EditorItemFlyoutMenuViewModel { get; }
    
    /// <summary>
    /// Provides the underlying data model and a method execution service for the Settings flyout menu.
    /// </summary>
    ISettingsFlyoutMenuViewModel SettingsFlyoutMenuViewModel { get; }
    
    /// <summary>
    /// Registers a command receiver with the macro editor view-model
    /// </summary>
    /// <param name="commandReceiver">
    /// Command receiver to register - this will be called when macro editor box commands are executed
    /// either from the item flyout menu or from keys pressed directly on the canvas.
    /// </param>
    void RegisterCommandReceiver(IMacroEditorCommandReceiver commandReceiver);
}
