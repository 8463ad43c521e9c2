/*
 * Carries an immutable request to switch the editor workspace: the target workspace type, an
 * optional page, a content position and an optional workspace manager.
 */
using System;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using SiMon_Common.Models;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    public class ChangeEditorWorkspaceData
    {


        public WorkspaceType WorkspaceType { get; }
        public EditorPage Page { get; }
        public ContentPosition Position { get; }

        public IEditorWorkspaceManager WorkspaceManager { get; }
        public ChangeEditorWorkspaceData(WorkspaceType workspaceType,
            EditorPage page = null,
            ContentPosition? position = null,
            IEditorWorkspaceManager workspaceManager = null)
        {
            // A Page workspace needs the page it shows, so a missing page throws here instead of
            // being stored as null.
            if (workspaceType == WorkspaceType.Page && page == null)
                throw new ArgumentNullException(nameof(page));

            WorkspaceType = workspaceType;
            this.Page = page;
            // A position left null becomes ContentPosition.Default, so Position always holds a
            // value.
            this.Position = position ?? ContentPosition.Default;
            this.WorkspaceManager = workspaceManager;
        }
    }
}
