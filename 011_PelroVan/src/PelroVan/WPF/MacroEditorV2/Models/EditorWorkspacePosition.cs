/*
 * Editor scroll position, stored as a drawing point, together with its zoom factor.
 */
namespace PelroVan.WPF.MacroEditorV2.Models
{
    public struct EditorWorkspacePosition
    {
        public System.Drawing.Point EditorPosition { get; set; }
        public double Zoom { get; set; }
    }
}
