using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Threading.Tasks;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    /// <summary>
    /// Opens the editor's secondary windows: cache analysis for a whole editor cache or for a
    /// single page, a page preview, and the activity log. It also receives messenger messages that
    /// open the cache analysis window and that show or hide the page preload window.
    /// </summary>
    public interface IEditorWindowHostService : IRecipient<OpenCacheAnalysisWindowMessage>,
                                                IRecipient<ShowPagePreloadWindowMessage>,
                                                IRecipient<HidePagePreloadWindowMessage>
    {
        void OpenCacheAnalysisWindow(EditorItemCache editorCache);

        void OpenCacheAnalysisWindow(EditorPage editorPage);

        Task OpenPagePreview(EditorPage page);

        void OpenEditorActivityLog();
    }
}
