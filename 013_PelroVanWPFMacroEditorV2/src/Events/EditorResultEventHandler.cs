/*
 * Handler signature that receives the arguments of an editor result event.
 */
using PelroVan.WPF.MacroEditorV2.Events.Arguments;

namespace PelroVan.WPF.MacroEditorV2.Events
{
    public delegate void EditorResultEventHandler(object sender, EditorResultEventArgs e);
}
