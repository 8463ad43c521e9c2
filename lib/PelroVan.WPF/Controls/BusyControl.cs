using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PelroVan.WPF.Controls;

/// <summary>
/// Overlay shown while work runs: a message and a Cancel button. Visible while IsBusy is true;
/// Cancel raises <see cref="Cancelled"/>.
/// </summary>
public class BusyControl : UserControl
{
    public static readonly DependencyProperty IsBusyProperty = DependencyProperty.Register(
        nameof(IsBusy), typeof(bool), typeof(BusyControl), new PropertyMetadata(false, (d, e) => ((BusyControl)d).UpdateVisibility()));

    public static readonly DependencyProperty BusyMessageProperty = DependencyProperty.Register(
        nameof(BusyMessage), typeof(string), typeof(BusyControl), new PropertyMetadata("", (d, e) => ((BusyControl)d)._Text.Text = (string)e.NewValue ?? ""));

    private readonly TextBlock _Text = new() { Foreground = Brushes.White, HorizontalAlignment = HorizontalAlignment.Center, TextWrapping = TextWrapping.Wrap };

    public event EventHandler Cancelled;

    public BusyControl()
    {
        var cancel = new Button { Content = "Cancel", HorizontalAlignment = HorizontalAlignment.Center, Margin = new Thickness(5), Padding = new Thickness(10, 2, 10, 2) };
        cancel.Click += (s, e) => Cancelled?.Invoke(this, EventArgs.Empty);
        var panel = new StackPanel { VerticalAlignment = VerticalAlignment.Center };
        panel.Children.Add(_Text);
        panel.Children.Add(cancel);
        Content = new Grid { Background = new SolidColorBrush(Color.FromArgb(128, 0, 0, 0)), Children = { panel } };
        UpdateVisibility();
    }

    public bool IsBusy { get => (bool)GetValue(IsBusyProperty); set => SetValue(IsBusyProperty, value); }

    public string BusyMessage { get => (string)GetValue(BusyMessageProperty); set => SetValue(BusyMessageProperty, value); }

    private void UpdateVisibility() => Visibility = IsBusy ? Visibility.Visible : Visibility.Collapsed;
}
