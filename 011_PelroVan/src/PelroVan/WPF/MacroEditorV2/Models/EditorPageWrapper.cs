/*
 * Wraps either the global configuration or one editor page as a workspace tab model. For a page,
 * it subscribes to the page's PropertyChanged and copies PageHeader into Header and HasIssues into
 * its own HasIssues, so bindings on the wrapper follow the page. Call CleanUp when the wrapper is
 * dropped, so the handler is detached and the page stops updating it.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Enums;
using System;
using System.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    /// <summary>
    /// Used to hold a page and a workspace type.<br/>
    /// This way, a page does not need to know whether is part of<br/>
    /// the global configuration or a seperate page.
    /// </summary>
    public partial class EditorPageWrapper : ObservableObject, ICleanUp
    {
        /// <summary>
        /// Nothing in this class changes selection, content position or the position flag. They
        /// only change when other code sets them.
        /// </summary>
        [ObservableProperty]
        private bool _IsCurrentlySelected = false;

        [ObservableProperty]
        private bool _HasIssues = false;

        [ObservableProperty]
        private SiMon_Common.Models.ContentPosition _ContentPosition;

        [ObservableProperty]
        private bool _HasContentPositionSet = false;

        public EditorPageWrapper(WorkspaceType workspaceType, EditorPage page = null)
        {
            WorkspaceType = workspaceType;
            Page = page;

            // A page workspace must have a page. The global configuration can be built without
            // one.
            if (workspaceType == WorkspaceType.Page && page == null)
                throw new ArgumentNullException(nameof(page));

            switch (workspaceType)
            {
                case WorkspaceType.GlobalConfiguration:
                    this.Header = "Global";
                    break;

                case WorkspaceType.Page:
                    // page is not null at this point, so "Page" is used only when PageHeader
                    // itself is null. Other workspace types keep an empty Header and CanClose
                    // stays false.
                    this.Header = page?.PageHeader ?? "Page";
                    CanClose = true;
                    if (page != null)
                        page.PropertyChanged += Page_PropertyChanged;
                    break;
            }
        }

        private void Page_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (sender is not EditorPage editorPage)
                return;

            if (string.Equals(e.PropertyName, nameof(editorPage.PageHeader)))
                this.Header = editorPage.PageHeader;

            if (string.Equals(e.PropertyName, nameof(editorPage.HasIssues)))
                this.HasIssues = editorPage.HasIssues;
        }

        [ObservableProperty]
        private string _Header = "";

        public WorkspaceType WorkspaceType { get; }
        public EditorPage Page { get; }
        
        public bool IsGlobalConfiguration => WorkspaceType == WorkspaceType.GlobalConfiguration;

        public bool CanClose { get; } = false;

        public void CleanUp()
        {
            if (Page is not null)
                Page.PropertyChanged -= Page_PropertyChanged;
        }
    }
}
