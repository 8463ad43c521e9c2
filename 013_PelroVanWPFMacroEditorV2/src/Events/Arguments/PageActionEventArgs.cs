/*
 * Adds a PageAction to the EditorPage held by PageEventArgs, so handlers receive both the page and
 * what to do with it.
 */
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class PageActionEventArgs : PageEventArgs
    {
        public PageActionEventArgs(EditorPage page, PageAction action) : base(page)
        {
            this.Action = action;
        }

        public PageAction Action { get; }
    }
}
