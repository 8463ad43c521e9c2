using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace PelroVan.WPF.Controls;

/// <summary>
/// A small vector icon: <see cref="EmbededIcon"/> names the figure (ArrowUp, ArrowDown, close),
/// <see cref="SelecetdPathStyle"/> the box it is drawn in ("100x100Box"); drawn in Foreground.
/// </summary>
public class PathIconBox : Viewbox
{
    private static readonly Dictionary<string, string> Icons = new(StringComparer.OrdinalIgnoreCase)
    {
        ["ArrowUp"] = "M50,15 L90,75 L10,75 Z",
        ["ArrowDown"] = "M10,25 L90,25 L50,85 Z",
        ["close"] = "M20,10 L50,40 L80,10 L90,20 L60,50 L90,80 L80,90 L50,60 L20,90 L10,80 L40,50 L10,20 Z",
    };

    public static readonly DependencyProperty EmbededIconProperty = DependencyProperty.Register(
        nameof(EmbededIcon), typeof(string), typeof(PathIconBox), new PropertyMetadata("", (d, e) => ((PathIconBox)d).Update()));

    public static readonly DependencyProperty SelecetdPathStyleProperty = DependencyProperty.Register(
        nameof(SelecetdPathStyle), typeof(string), typeof(PathIconBox), new PropertyMetadata("100x100Box", (d, e) => ((PathIconBox)d).Update()));

    public static readonly DependencyProperty ForegroundProperty = Control.ForegroundProperty.AddOwner(typeof(PathIconBox),
        new FrameworkPropertyMetadata(Brushes.Black, FrameworkPropertyMetadataOptions.Inherits, (d, e) => ((PathIconBox)d).Update()));

    private readonly Path _Path = new();

    public PathIconBox()
    {
        Child = new Canvas { Width = 100, Height = 100, Children = { _Path } };
        Update();
    }

    public string EmbededIcon { get => (string)GetValue(EmbededIconProperty); set => SetValue(EmbededIconProperty, value); }
    public string SelecetdPathStyle { get => (string)GetValue(SelecetdPathStyleProperty); set => SetValue(SelecetdPathStyleProperty, value); }
    public Brush Foreground { get => (Brush)GetValue(ForegroundProperty); set => SetValue(ForegroundProperty, value); }

    private void Update()
    {
        _Path.Fill = Foreground;
        _Path.Data = EmbededIcon != null && Icons.TryGetValue(EmbededIcon, out var data) ? Geometry.Parse(data) : null;
    }
}
