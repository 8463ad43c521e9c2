/*
 * Actions for editor functions; Undefined (0) means no action is chosen.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum EditorFunctionAction : int
    {
        Undefined = 0,
        AddPreview
    }
}
