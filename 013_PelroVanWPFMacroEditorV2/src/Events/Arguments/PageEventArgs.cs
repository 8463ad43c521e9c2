/*
 * Base event data holding one EditorPage, which the page-action argument classes extend with an
 * action.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{ 
    public class PageEventArgs : EventArgs
    {
        public EditorPage Page { get; }

        public PageEventArgs(EditorPage page)
        { 
            this.Page = page; 
        }
    }
}
