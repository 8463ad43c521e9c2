/*
 * Overlay that stays collapsed until IsBusy turns true, then covers its area with half-transparent
 * black and shows Message in white. Both dependency properties push new values into the control
 * through change callbacks, so bindings on IsBusy and Message drive the overlay with no further
 * code.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PelroVan.WPF;

/// <summary>Covers the area it is placed in with a dimmed layer and <see cref="Message"/> while <see cref="IsBusy"/>.</summary>
public class simonBusyDecorator : UserControl
{
    /// <summary>
    /// Visibility follows IsBusy only through this callback, which fires on changes only; that is
    /// why the constructor sets the collapsed state itself.
    /// </summary>
    public static readonly DependencyProperty IsBusyProperty = DependencyProperty.Register(
        nameof(IsBusy), typeof(bool), typeof(simonBusyDecorator), new PropertyMetadata(false, (d, e) => ((simonBusyDecorator)d).Visibility = (bool)e.NewValue ? Visibility.Visible : Visibility.Collapsed));

    /// <summary>
    /// A null message is shown as empty text.
    /// </summary>
    public static readonly DependencyProperty MessageProperty = DependencyProperty.Register(
        nameof(Message), typeof(string), typeof(simonBusyDecorator), new PropertyMetadata("", (d, e) => ((simonBusyDecorator)d)._Text.Text = (string)e.NewValue ?? ""));

    private readonly TextBlock _Text = new() { Foreground = Brushes.White, HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center, TextWrapping = TextWrapping.Wrap };

    public simonBusyDecorator()
    {
        // A high z-index keeps the overlay above its siblings in the same panel, so it covers
        // them.
        Panel.SetZIndex(this, 100);
        // Alpha 128 of 255 gives roughly 50 percent black over the content.
        Content = new Grid { Background = new SolidColorBrush(Color.FromArgb(128, 0, 0, 0)), Children = { _Text } };
        Visibility = Visibility.Collapsed;
    }

    public bool IsBusy { get => (bool)GetValue(IsBusyProperty); set => SetValue(IsBusyProperty, value); }
    public string Message { get => (string)GetValue(MessageProperty); set => SetValue(MessageProperty, value); }
}
