/*
 * Works like PageActionEventArgs but carries an UnlistedPageAction; both classes get their page
 * from the PageEventArgs base.
 */
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class UnlistedPageActionEventArgs : PageEventArgs
    {
        public UnlistedPageActionEventArgs(EditorPage page, UnlistedPageAction action) : base(page)
        {
            this.Action = action;
        }

        public UnlistedPageAction Action { get; }
    }
}
