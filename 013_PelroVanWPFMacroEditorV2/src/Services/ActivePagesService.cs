using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using Trace = System.Diagnostics.Trace;

namespace PelroVan.WPF.MacroEditorV2.Services;

/// <summary>
/// Service to keep track of currently active pages
/// </summary>
public class ActivePagesService : IActivePagesService
{
    /// <summary>
    /// Collection of open pages
    /// </summary>
    public ObservableCollection<EditorPageWrapper> ActivePages { get; } = [];

    /// <summary>
    /// Collection of pages and their parents
    /// </summary>
    private readonly Dictionary<EditorPageWrapper, string> _PagesAndParents = [];

    /// <summary>
    /// Adds a page to the collection of open (but not necessarily selected) pages
    /// </summary>
    /// <param name="wrapper">Page to add</param>
    public void AddToActivePages(EditorPageWrapper wrapper)
    {
        ActivePages.Add(wrapper);
    }

    /// <summary>
    /// Check if the page is already active
    /// </summary>
    /// <param name="wrapper">page to check</param>
    /// <returns>True if active</returns>
    public bool ContainsActivePage(EditorPageWrapper wrapper)
    {
        // Only one Editor workspace can be open, so any active Editor wrapper counts as a match
        // regardless of its page.
        if (wrapper.WorkspaceType == WorkspaceType.GlobalConfiguration)
            return ActivePages.Any(x => x.WorkspaceType == WorkspaceType.GlobalConfiguration);

        var page = wrapper.Page;
        if (page is null) return false;

        // Matches on the wrapped page, not on the wrapper instance, so a new wrapper for an
        // already open page is still found.
        return ActivePages.Any(x => x.Page?.Equals(page) ?? false);
    }

    /// <summary>
    /// Remove a page from the active page collection
    /// </summary>
    /// <param name="wrapper">Page to remove</param>
    public void RemoveFromActivePages(EditorPageWrapper wrapper)
    {
        // The Editor workspace is never removed through this method; only Page workspaces are.
        if (wrapper.WorkspaceType == WorkspaceType.GlobalConfiguration)
            return;

        var page = wrapper.Page;
        if (page is null)
            return;

        // The stored wrapper may be a different instance than the one passed in, so it is looked
        // up by page before removal.
        var existingWrapper = ActivePages.FirstOrDefault(x => x.Page?.Equals(page) ?? false);
        if (existingWrapper is not null)
        {
            ActivePages.Remove(existingWrapper);
            // The parent registration is keyed by the stored wrapper, so it is dropped together
            // with the page to keep both collections in step.
            _PagesAndParents.Remove(existingWrapper);
        }
    }

    /// <summary>
    /// Tries to get the registered parent of the given page
    /// </summary>
    /// <param name="pageWrapper">The page to get the parent for.</param>
    /// <param name="parent">The parent found for the page (if any.)</param>
    /// <returns>True if a registration could be found, otherwise false.</returns>
    public bool TryGetParent(EditorPageWrapper pageWrapper, out string? parent)
    {
        parent = null;

        // Keys are matched by workspace type and page rather than by reference, so an equivalent
        // wrapper finds the registration.
        var wrapperKey = FindWrapperKey(pageWrapper);
        if (wrapperKey is null)
            return false;

        return _PagesAndParents.TryGetValue(wrapperKey, out parent);
    }

    /// <summary>
    /// Registers a parent for the given page, if a parent is already registered, the parent is replaced.
    /// </summary>
    /// <param name="pageWrapper">The page the parent was loaded in</param>
    /// <param name="parent">the parent</param>
    public void RegisterParent(EditorPageWrapper pageWrapper, string parent)
    {
        var wrapperKey = FindWrapperKey(pageWrapper);
        // Removing the equivalent key first keeps at most one entry per page when the caller
        // passes a different wrapper instance.
        if (wrapperKey is not null)
            _PagesAndParents.Remove(wrapperKey);

        _PagesAndParents[pageWrapper] = parent;
        Trace.TraceInformation($"Parent for page wrapper {pageWrapper.Header} is now {parent}");
    }

    /// <summary>
    /// Unregisters the given parent from the given page, only if the currently registered parent is the same one as the one to remove.
    /// </summary>
    /// <param name="pageWrapper">The pageWrapper</param>
    /// <param name="oldParent">The parent to remove</param>
    public void UnregisterParent(EditorPageWrapper pageWrapper, string oldParent)
    {
        var wrapperKey = FindWrapperKey(pageWrapper);
        if (wrapperKey is null)
            return;

        if (!_PagesAndParents.TryGetValue(wrapperKey, out var currentParent))
            return;

        // Ordinal string comparison; a parent registered later by someone else is left untouched.
        if (currentParent != oldParent)
            return;

        _PagesAndParents.Remove(wrapperKey);
        Trace.TraceInformation($"Parent for page wrapper {pageWrapper.Header} is not {oldParent} anymore");
    }

    /// <summary>
    /// Searches the registration keys with the same matching rules used for active pages.
    /// </summary>
    private EditorPageWrapper? FindWrapperKey(EditorPageWrapper pageWrapper)
    {
        var workspaceType = pageWrapper.WorkspaceType;
        var page = pageWrapper.Page;

        return FindActivePage(_PagesAndParents.Keys, workspaceType, page);
    }

    /// <summary>
    /// Find an existing wrapper based on the workspace type and the given page.
    /// Page will be ignored if null or WorkspaceType is <see cref="WorkspaceType.GlobalConfiguration"/>
    /// </summary>
    /// <param name="workspaceType">Type of the workspace</param>
    /// <param name="page">Page to search for</param>
    /// <returns>The found page wrapper, otherwise null</returns>
    public EditorPageWrapper? FindActivePage(WorkspaceType workspaceType, EditorPage? page = null)
    {
        return FindActivePage(ActivePages, workspaceType, page);
    }

    /// <summary>
    /// Workspace types other than Editor and Page always yield null. For Page, a null page only
    /// matches wrappers whose page EditorPage.AreEqual treats as equal to null.
    /// </summary>
    public EditorPageWrapper? FindActivePage(IEnumerable<EditorPageWrapper> wrapperCollection, WorkspaceType workspaceType, EditorPage? page = null)
    {
        EditorPageWrapper? result = null;
        switch (workspaceType)
        {
            case WorkspaceType.GlobalConfiguration:
                result = wrapperCollection.FirstOrDefault(x => x.WorkspaceType == WorkspaceType.GlobalConfiguration);
                break;
            case WorkspaceType.Page:
                result = wrapperCollection.FirstOrDefault(x => x.WorkspaceType == WorkspaceType.Page && EditorPage.AreEqual(x.Page, page));
                break;
        }

        return result;
    }
}
