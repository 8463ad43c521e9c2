/*
 * Annotation flyout actions; SimpleText (0) is the only value.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums.Flyout
{
    public enum AnnotationFlyoutAction : int
    {
        SimpleText = 0
    }
}
