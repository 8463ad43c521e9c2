// Stand-in for the ScottPlot.WPF package: only the members SiMon uses.
// 010 reaches it through SiMon_ValueViewer's PlotControl: PlotControl.Plot (styles, axes, data) and Refresh().
// The control holds a real ScottPlot Plot (ScottPlot package); it does not draw it.
using System.Windows.Controls;

namespace ScottPlot.WPF
{
    public class WpfPlot : Control
    {
        public Plot Plot { get; } = new Plot();

        /// <summary>Asks for a redraw of the plot.</summary>
        public void Refresh() => InvalidateVisual();
    }
}
