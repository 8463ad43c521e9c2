using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    /// <summary>
    /// Width and height are read-only and are taken from the item's current visuals.
    /// </summary>
    public interface IEditorWorkspaceItem : IEditorItem
    {
        double ItemHeight { get; }
        double ItemWidth { get; }

        void UpdateVisuals();

        /// <summary>
        /// Creates a deep clone of the current instance for the preview layer whilst keeping the reference to <see cref="EditorItemCache"/>.
        /// </summary>
        /// <returns>
        /// The newly created instance of this item.
        /// </returns>
        IEditorWorkspaceItem CreateClone(bool fromPreviewLayer = true);
    }
}
