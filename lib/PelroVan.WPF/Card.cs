using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PelroVan.WPF;

/// <summary>A framed box with a header line above its content.</summary>
public class Card : HeaderedContentControl
{
    public Card()
    {
        var template = new ControlTemplate(typeof(Card));
        var border = new FrameworkElementFactory(typeof(Border));
        border.SetValue(Border.BorderBrushProperty, Brushes.Gray);
        border.SetValue(Border.BorderThicknessProperty, new Thickness(1));
        border.SetValue(Border.CornerRadiusProperty, new CornerRadius(3));
        border.SetValue(Border.PaddingProperty, new Thickness(5));
        var panel = new FrameworkElementFactory(typeof(DockPanel));
        var header = new FrameworkElementFactory(typeof(ContentPresenter));
        header.SetValue(ContentPresenter.ContentSourceProperty, "Header");
        header.SetValue(DockPanel.DockProperty, Dock.Top);
        header.SetValue(TextBlock.FontWeightProperty, FontWeights.Bold);
        var content = new FrameworkElementFactory(typeof(ContentPresenter));
        panel.AppendChild(header);
        panel.AppendChild(content);
        border.AppendChild(panel);
        template.VisualTree = border;
        Template = template;
    }
}
