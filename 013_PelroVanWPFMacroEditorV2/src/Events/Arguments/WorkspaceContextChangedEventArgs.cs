/*
 * Event data for a change of workspace context, holding the WorkspaceType and, for page
 * workspaces, the EditorPage.
 */
using PelroVan.WPF.MacroEditorV2.Enums;
using System;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class WorkspaceContextChangedEventArgs : EventArgs
    {
        public WorkspaceContextChangedEventArgs(WorkspaceType workspaceType, EditorPage page = default)
        {
            // A Page workspace needs a page and throws when page is default. For every other
            // workspace type the page may be left at its default.
            if (workspaceType == WorkspaceType.Page && page == default)
                throw new ArgumentNullException(nameof(page));

            this.WorkspaceType = workspaceType;

            this.Page = page;
        }

        public WorkspaceType WorkspaceType { get; }

        public EditorPage Page { get; }
    }
}
