/*
 * Contract for objects that take a workspace manager through RegisterWorkspaceManager and expose
 * it read-only as WorkspaceManager.
 */
using PelroVan.WPF.MacroEditorV2.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IRegisterWorkspaceManager
    {
        IEditorWorkspaceManager WorkspaceManager { get; }

        void RegisterWorkspaceManager(IEditorWorkspaceManager workspaceManager);
    }
}
