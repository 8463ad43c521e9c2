using ScottPlot;

namespace SiMon_ValueViewer.Library.Events;

/// <summary>Mouse position over a plot, in plot coordinates.</summary>
public class MouseMoveEventArgs : EventArgs
{
    public MouseMoveEventArgs(Coordinates cords) => Cords = cords;

    public Coordinates Cords { get; }
}
