/*
 * Removes only the connections (0) or all selected elements (1).
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum RemoveSelectedElementsType
    {
        Connections = 0,
        All
    }
}
