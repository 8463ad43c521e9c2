/*
 * Event data naming a single EditorWorkspaceItem, set once in the constructor and read-only
 * afterwards.
 */
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class EditorWorkspaceItemEventArgs : EventArgs
    {
        public EditorWorkspaceItem Item { get; }
        public EditorWorkspaceItemEventArgs(EditorWorkspaceItem item)
        {
            this.Item = item;
        }
    }
}
