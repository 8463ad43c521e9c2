using System.Windows;
using System.Windows.Media;
using ICSharpCode.AvalonEdit;

namespace PelroVan.WPF.Controls;

/// <summary>AvalonEdit text editor with a bindable Text and marked (highlighted) lines.</summary>
public class BindableAvalonEditor : TextEditor
{
    public static readonly DependencyProperty BoundTextProperty = DependencyProperty.Register(
        nameof(BoundText), typeof(string), typeof(BindableAvalonEditor),
        new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((BindableAvalonEditor)d).Text = (string)e.NewValue));

    private readonly Dictionary<int, (Brush Foreground, Brush Background)> _LineHighlights = new();

    public BindableAvalonEditor()
    {
        TextChanged += (s, e) => { if (BoundText != Text) BoundText = Text; };
    }

    public string BoundText { get => (string)GetValue(BoundTextProperty); set => SetValue(BoundTextProperty, value); }

    /// <summary>Lines (1-based) marked by <see cref="HighlightLine"/> with their brushes.</summary>
    public IReadOnlyDictionary<int, (Brush Foreground, Brush Background)> LineHighlights => _LineHighlights;

    public void HighlightLine(int line, Brush foreground, Brush background) => _LineHighlights[line] = (foreground, background);

    public void RemoveAllCustomLineHighlights() => _LineHighlights.Clear();
}
