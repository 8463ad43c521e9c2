/*
 * Settings flyout menus; Empty (0) means no menu is open.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums.Flyout
{
    public enum EditorSettingsFlyoutMenuType : int
    {
        Empty = 0,
        PageProperties,
        ItemLimits,
        Search
    }
}
