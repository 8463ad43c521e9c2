/*
 * Three code-built views whose bindings name DataContext properties as strings, so renaming a
 * view-model property breaks the binding without a compile error. Each view shows the view model's
 * PlotControl through a ContentPresenter, so the plot control itself comes from the view model.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace SiMon_ValueViewer.Controls.WPF.Controls;

/// <summary>
/// Shows one diagram (DataContext: ScottPlotControlViewModel): title, an "add data point" button
/// and the plot.
/// </summary>
public class ScottPlotControl : UserControl
{
    public ScottPlotControl()
    {
        var title = new TextBlock { Margin = new Thickness(5), FontWeight = FontWeights.Bold };
        title.SetBinding(TextBlock.TextProperty, new Binding("Title"));
        // Source is this control, so the title follows the control's Foreground, not a view-model
        // property.
        title.SetBinding(TextBlock.ForegroundProperty, new Binding(nameof(Foreground)) { Source = this });
        var add = new Button { Content = "+", Width = 24, Margin = new Thickness(5) };
        add.SetBinding(Button.CommandProperty, new Binding("AddDkCommand"));
        var header = new DockPanel();
        // The docked button is added before the title so the title, as last child, fills the
        // remaining width.
        DockPanel.SetDock(add, Dock.Right);
        header.Children.Add(add);
        header.Children.Add(title);
        var plot = new ContentPresenter();
        plot.SetBinding(ContentPresenter.ContentProperty, new Binding("PlotControl"));
        var panel = new DockPanel { MinWidth = 300, MinHeight = 200 };
        DockPanel.SetDock(header, Dock.Top);
        panel.Children.Add(header);
        // Added last so it fills the space below the header.
        panel.Children.Add(plot);
        Content = panel;
    }
}

/// <summary>
/// Meter analysis (DataContext: MeterAnalasysControlViewModel): the list of meters on the left
/// (while ShowLeftPanel) and the bar chart.
/// </summary>
public class MeterAnalasysControl : UserControl
{
    public MeterAnalasysControl()
    {
        var meters = new ListBox { Width = 180, DisplayMemberPath = "Name" };
        meters.SetBinding(ItemsControl.ItemsSourceProperty, new Binding("Meters"));
        // Collapses the list when ShowLeftPanel is false, so the chart takes the full width.
        meters.SetBinding(VisibilityProperty, new Binding("ShowLeftPanel") { Converter = new BooleanToVisibilityConverter() });
        var plot = new ContentPresenter();
        plot.SetBinding(ContentPresenter.ContentProperty, new Binding("PlotControl"));
        var panel = new DockPanel();
        DockPanel.SetDock(meters, Dock.Left);
        panel.Children.Add(meters);
        panel.Children.Add(plot);
        // The control's height comes from the view model's Height property.
        SetBinding(HeightProperty, new Binding("Height"));
        Content = panel;
    }
}

/// <summary>A dashboard (DataContext: DashControlViewModel): its elements' plots one below the other.</summary>
public class DashControl : UserControl
{
    public DashControl()
    {
        // Template built in code: each item of Elements gets its own ContentPresenter showing that
        // item's PlotControl, at least 250 pixels high.
        var plot = new FrameworkElementFactory(typeof(ContentPresenter));
        plot.SetBinding(ContentPresenter.ContentProperty, new Binding("PlotControl"));
        plot.SetValue(MinHeightProperty, 250.0);
        var items = new ItemsControl { ItemTemplate = new DataTemplate { VisualTree = plot } };
        items.SetBinding(ItemsControl.ItemsSourceProperty, new Binding("Elements"));
        // Scrolls vertically once the stacked plots exceed the available height.
        Content = new ScrollViewer { Content = items, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };
    }
}
