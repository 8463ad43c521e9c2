/*
 * Two grid search modes: one at full scale and one downscaled.
 */
namespace PelroVan.WPF.MacroEditorV2.Pathfinding
{
    public enum GridSearchMode
    {
        Unscaled,
        DownScaled
    }
}
