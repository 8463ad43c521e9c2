using System;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    /// <summary>
    /// Provides additional event handlers for any <see cref="IEditorItem"/> which is an annotation.
    /// </summary>
    public interface IAnnotationItem
    {
        /// <summary>
        /// Propergates change events for the dimensions of the annotation item.
        /// </summary>
        event EventHandler<(double width, double height)> DimensionsChanged;

        /// <summary>
        /// Propagates changes to the text of the annotation.
        /// </summary>
        event EventHandler<string> TextChanged;
    }
}
