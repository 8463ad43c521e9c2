/*
 * Whether a page is added (0) or removed (1).
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum PageActionType
    {
        Add = 0,
        Remove
    }
}
