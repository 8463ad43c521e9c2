/*
 * Event data carrying the selected item, as an untyped object, for a selection made by a mouse
 * press.
 */
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class ItemSelectedMouseDownEventArgs : EventArgs
    {
        public ItemSelectedMouseDownEventArgs(object selectedItem)
        {
            this.SelectedItem = selectedItem;
        }

        public object SelectedItem { get; }
    }
}
