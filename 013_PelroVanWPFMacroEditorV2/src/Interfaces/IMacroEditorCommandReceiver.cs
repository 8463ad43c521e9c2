/*
 * Editor commands for pages, workspaces and caches, each returning a Task so callers can await the
 * result. Commands on one page take an EditorPage, while reload and clear take an
 * EditorPageWrapper.
 */
using System.Threading.Tasks;

using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    public interface IMacroEditorCommandReceiver
    {
        Task Save();

        Task EditorItemCacheUpdated();

        Task ChangeWorkspace(ChangeEditorWorkspaceData instruction);
        Task WorkspaceChanged(ChangeEditorWorkspaceData instruction);

        Task AddPage(EditorPage page);

        Task ActivateAllPageMacros(EditorPage page);
        Task DeactivateAllPagesMacros(EditorPage page);

        Task ExportPage(EditorPage page);
        /// <summary>
        /// ExportAllPages and ImportPage take no page argument, unlike the single-page commands
        /// around them.
        /// </summary>
        Task ExportAllPages();

        Task ImportPage();

        Task UpdatePageProperties(EditorPage page);

        Task RestoreHiddenPage(EditorPage page);

        Task RemovePage(EditorPage page);

        Task PreviewHiddenPage(EditorPage page);

        Task ReloadPage(EditorPageWrapper wrapper);

        Task ClearPage(EditorPageWrapper wrapper);

        Task CheckCachesInSync();

        Task CheckForIssues();

        Task ShowIssuesForPage(EditorPage page);
    }
}
