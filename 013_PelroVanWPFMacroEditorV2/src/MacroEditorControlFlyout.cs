/*
 * Flyouts the macro editor control can show, with None meaning no flyout.
 */
namespace PelroVan.WPF.MacroEditorV2
{
    public enum MacroEditorControlFlyout
    {
        None,

        Pages,
        UnlistedPages,
        Datakonfigs,
        MacroTemplates,
        Annotations
    }
}
