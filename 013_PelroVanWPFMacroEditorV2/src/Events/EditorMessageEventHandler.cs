/*
 * Handler signature that receives the arguments of an editor message event.
 */
using PelroVan.WPF.MacroEditorV2.Events.Arguments;

namespace PelroVan.WPF.MacroEditorV2.Events
{
    public delegate void EditorMessageEventHandler(object sender, EditorMessageEventArgs e);
}
