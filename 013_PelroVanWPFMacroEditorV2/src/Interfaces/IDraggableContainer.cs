/*
 * Contract for editor items that report drag start, drag movement and drag end, plus container
 * mouse enter, leave, down and double click.
 */
using System.Windows.Controls.Primitives;
using PelroVan.WPF.MacroEditorV2.Events;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    /// <summary>
    /// Denotes an <see cref="IEditorItem"/> to block mouse input when it is dragged.
    /// </summary>
    public interface IDraggableContainer : IEditorItem
    {
        #region Events

        /// <summary>
        /// The drag events use the standard WPF thumb delegate types, so their handler signatures
        /// match those of a WPF Thumb.
        /// </summary>
        event DragStartedEventHandler DragStarted;
        event DragCompletedEventHandler DragCompleted;
        event DragDeltaEventHandler DragDelta;

        event ContainerMouseEnterEventHandler ContainerMouseEnter;
        event ContainerMouseLeaveEventHandler ContainerMouseLeave;
        event ContainerMouseDownEventHandler ContainerMouseDown;
        event ContainerMouseDoubleClickEventHandler ContainerMouseDoubleClick;

        #endregion
    }
}
