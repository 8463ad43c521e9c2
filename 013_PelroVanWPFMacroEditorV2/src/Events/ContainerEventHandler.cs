/*
 * Handler signatures for container drag and mouse events, reusing the WPF thumb drag argument
 * types and the WPF mouse input argument types.
 */
using System;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace PelroVan.WPF.MacroEditorV2.Events
{
    public delegate void ContainerStartDraggingEventHandler(object sender, DragStartedEventArgs e);
    public delegate void ContainerDragDeltaEventHandler(object sender, DragDeltaEventArgs e);
    public delegate void ContainerStopDraggingEventHandler(object sender, DragCompletedEventArgs e);

    public delegate void ContainerMouseEnterEventHandler(object sender, MouseEventArgs e);
    public delegate void ContainerMouseLeaveEventHandler(object sender, MouseEventArgs e);
    public delegate void ContainerMouseDownEventHandler(object sender, MouseButtonEventArgs e);
    /// <summary>
    /// Double click hands over a plain EventArgs, so handlers get no mouse position or button from
    /// it.
    /// </summary>
    public delegate void ContainerMouseDoubleClickEventHandler(object sender, EventArgs e);
}
