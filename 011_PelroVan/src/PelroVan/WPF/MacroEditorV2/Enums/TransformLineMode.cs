/*
 * Line drawing mode: Straight (0) or Smart (1).
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum TransformLineMode : int
    {
        Straight = 0,
        Smart
    }
}
