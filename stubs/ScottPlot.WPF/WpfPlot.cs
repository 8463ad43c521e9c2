// Stand-in for the ScottPlot.WPF package: only the members SiMon uses.
// 010 reaches it through SiMon_ValueViewer's PlotControl: PlotControl.Plot (styles, axes, data), Refresh() and Menu.Clear().
// The control holds a real ScottPlot Plot (ScottPlot package); it does not draw it.
using System.Collections.Generic;
using System.Windows.Controls;

namespace ScottPlot.WPF
{
    public class WpfPlot : Control
    {
        public Plot Plot { get; } = new Plot();

        /// <summary>Items of the right-click menu (the stand-in keeps the list, it shows no menu).</summary>
        public IPlotMenu Menu { get; set; } = new WpfPlotMenu();

        /// <summary>Asks for a redraw of the plot.</summary>
        public void Refresh() => InvalidateVisual();
    }

    /// <summary>Right-click menu of a WpfPlot: a list of items; ShowContextMenu shows nothing in this stand-in.</summary>
    public class WpfPlotMenu : IPlotMenu
    {
        public List<ContextMenuItem> ContextMenuItems { get; } = new();
        public void Reset() => ContextMenuItems.Clear();
        public void Clear() => ContextMenuItems.Clear();
        public void Add(string Label, System.Action<Plot> action) => ContextMenuItems.Add(new ContextMenuItem { Label = Label, OnInvoke = action });
        public void AddSeparator() => ContextMenuItems.Add(new ContextMenuItem { IsSeparator = true });
        public void ShowContextMenu(Pixel pixel) { }
    }
}
