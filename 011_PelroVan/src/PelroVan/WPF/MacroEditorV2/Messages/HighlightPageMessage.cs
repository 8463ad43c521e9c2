using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    /// <summary>
    /// Message that the editor workspace viewmodel listens to. This indicates that the 
    /// workspace should scroll to the page view and display the page
    /// </summary>
    /// <param name="PageWrapper">Wrapper around the page that is related to the request of selecting the page</param>
    public record HighlightPageMessage(EditorPageWrapper PageWrapper);
}
