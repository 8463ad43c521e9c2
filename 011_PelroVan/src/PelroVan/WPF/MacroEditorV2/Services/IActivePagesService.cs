using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace PelroVan.WPF.MacroEditorV2.Services
{
    /// <summary>
    /// Manages open <see cref="EditorPage"/> objects and allows to find <see cref="EditorPageWrapper"/> connected to a page.
    /// </summary>
    public interface IActivePagesService
    {
        /// <summary>
        /// Entries are unique by EditorPageWrapper.ID, as enforced by the add, contains and remove
        /// methods.
        /// </summary>
        ObservableCollection<EditorPageWrapper> ActivePages { get; }

        /// <summary>
        /// Adds a <see cref="EditorPageWrapper"/> to activepages-collection if none is found with EditorPageWrapper.ID.
        /// Will skip wrappers that have the <b>EditorSearchSettingsWrapper</b> type.
        /// </summary>
        void AddToActivePages(EditorPageWrapper wrapper);

        /// <summary>
        /// Returns <b>true</b> if a <see cref="EditorPageWrapper"/> was found in activepages-collection with EditorPageWrapper.ID
        /// </summary>
        bool ContainsActivePage(EditorPageWrapper wrapper);

        /// <summary>
        /// Removes a <see cref="EditorPageWrapper"/> from active pages if already already exists (<see cref="EditorPageWrapper.ID"/>)
        /// </summary>
        void RemoveFromActivePages(EditorPageWrapper wrapper);

        /// <summary>
        /// Finds a page wrapper by searching through the <see cref="ActivePages"/> collection.
        /// </summary>
        /// <param name="workspaceType">Search filter</param>
        /// <param name="page">If present changes the way to search for <see cref="EditorPageWrapper"/> if <see cref="WorkspaceType.Page"/> is given</param>
        /// <returns><b>null</b> if not page wrapper matching the type can be found</returns>
        EditorPageWrapper FindActivePage(WorkspaceType workspaceType, EditorPage page = null);

        /// <summary>
        /// Finds a page wrapper by searching through another collection that contains page wrapper objects.
        /// </summary>
        /// <param name="wrapperCollection">The collection to search</param>
        /// <param name="workspaceType">Search filter</param>
        /// <param name="page">If present changes the way to search for <see cref="EditorPageWrapper"/> if <see cref="WorkspaceType.Page"/> is given</param>
        /// <returns><b>null</b> if not page wrapper matching the type can be found</returns>
        EditorPageWrapper FindActivePage(IEnumerable<EditorPageWrapper> wrapperCollection, WorkspaceType workspaceType, EditorPage page = null);

        /// <summary>
        /// Follows the Try pattern: it returns false when the wrapper has no registered parent.
        /// </summary>
        bool TryGetParent(EditorPageWrapper pageWrapper, out string parent);
        void RegisterParent(EditorPageWrapper pageWrapper, string parent);
        /// <summary>
        /// The old parent is passed in so the matching registration can be removed.
        /// </summary>
        void UnregisterParent(EditorPageWrapper pageWrapper, string oldParent);
    }
}
