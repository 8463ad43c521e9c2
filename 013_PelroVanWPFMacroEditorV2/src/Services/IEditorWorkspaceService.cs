using System;
using System.Collections.Generic;
using System.Threading.Tasks;

using CommunityToolkit.Mvvm.Messaging;

using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Services
{
    /// <summary>
    /// Manages the current <see cref="IEditorWorkspace"/> of the MacroEditor and acts as a cache for all workspaces.
    /// If the history of the current <see cref="ChangeEditorWorkspaceData"/> has already been loaded, it is retrieved from memory.
    /// Otherwise, it is loaded from the db.
    /// </summary>
    public interface IEditorWorkspaceService : IRecipient<RefreshItemReferencesMessage>, IRecipient<ActiveWorkspaceManagerChangedMessage>
    {
        /// <summary>
        /// The manager whose workspace is active; this changes on
        /// ActiveWorkspaceManagerChangedMessage.
        /// </summary>
        IEditorWorkspaceManager ActiveWorkspaceManager { get; }

        /// <summary>
        /// Managers must be registered to become active and unregistered once disposed.
        /// </summary>
        void RegisterWorkspaceManager(IEditorWorkspaceManager workspaceManager);
        void UnregisterWorkspaceManager(IEditorWorkspaceManager workspaceManager);

        /// <summary>
        /// Returns the cache holding the items of the global workspace.
        /// </summary>
        EditorItemCache GetGlobalItemCache();
        /// <summary>
        /// Returns the cache for a workspace type and page; the wrapper overload takes both from
        /// the wrapper.
        /// </summary>
        EditorItemCache GetItemCache(WorkspaceType type, EditorPage page);
        EditorItemCache GetItemCache(EditorPageWrapper wrapper);

        /// <summary>
        /// If not accessing the layout so far, the item is loaded form db and set to the current layout as well as put into the cache.
        /// If the <see cref="EditorPage"/> is already loaded once, the version in the cache is used.
        /// If force load is true, the item is reloaded from the db. If it has been accessed previously, it is deleted from the cache and the new layout is put in the cache.
        /// </summary>
        Task<IEditorWorkspace> LoadWorkspace(WorkspaceType type,
            EditorPage page,
            bool forceReload = false,
            IProgress<clsDateString> progress = null,
            bool readOnly = false);

        /// <summary>
        /// Overloads follow the same cache rules, with forceReload replacing any cached layout.
        /// </summary>
        Task<IEditorWorkspace> LoadWorkspace(EditorPageWrapper wrapper,
            bool forceReload = false,
            IProgress<clsDateString> progress = null,
            bool readOnly = false);

        Task<IEditorWorkspace> LoadGlobalWorkspace(bool forceReload = false,
            IProgress<clsDateString> progress = null,
            bool readOnly = false);

        Task<IEditorWorkspace> LoadPagedWorkspace(EditorPage page,
            bool forceReload = false,
            IProgress<clsDateString> progress = null,
            bool readOnly = false);

        /// <summary>
        /// Completes loading steps for a workspace after it has been obtained.
        /// </summary>
        Task FinishLoading(IEditorWorkspace workspace);

        /// <summary>
        /// Creates a workspace with no items, for cases where no page is shown.
        /// </summary>
        IEditorWorkspace CreateEmptyWorkspace();

        /// <summary>
        /// Builds trigger macro data from the items in the given cache.
        /// </summary>
        List<DataKonfigTriggerMacro> GetTriggerMacros(EditorItemCache itemCache);
    }
}
