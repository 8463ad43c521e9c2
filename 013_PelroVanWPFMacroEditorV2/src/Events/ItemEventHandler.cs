/*
 * Handler signatures for Datakonfig changes, item messages and the mouse leaving an item selection
 * list.
 */
using PelroVan.WPF.MacroEditorV2.Events.Arguments;

namespace PelroVan.WPF.MacroEditorV2.Events
{
    public delegate void DatakonfigChangeHandler(object sender, DatakonfigChangeEventArgs e);

    public delegate void ItemMessageEventHandler(object sender, ItemMessageEventArgs e);

    public delegate void ItemSelectionMouseLeaveEventHandler(object sender, ItemSelectionListMouseLeaveEventArgs e);
}
