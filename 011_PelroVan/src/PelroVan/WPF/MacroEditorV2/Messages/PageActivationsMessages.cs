using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    /// <summary>
    /// This message should be sent, when the preload window should be preloaded with the provided pages.
    /// </summary>
    /// <param Name="Pages"> The pages to load.</param>
    public record class PreloadPagesMessage(List<EditorPage> Pages);

    /// <summary>
    /// This message should be sent, when the preload overlay is unhidden
    /// and will anchor itself to the maineditor window
    /// </summary>
    public record class ShowPagePreloadWindowMessage();

    /// <summary>
    /// This message should be sent, when the preload overlay is hidden.
    /// </summary>
    public record class HidePagePreloadWindowMessage();
}
