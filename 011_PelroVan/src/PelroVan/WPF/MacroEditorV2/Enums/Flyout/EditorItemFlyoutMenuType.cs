/*
 * Item flyout menus; Empty (0) is the default, and the others count up from 1.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums.Flyout
{
    public enum EditorItemFlyoutMenuType : int
    {
        Empty = 0,
        Pages,
        UnlistedPages,
        Variables,
        Functions,
        Annotations,
        ActivityInformation
    }
}
