using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PelroVan.WPF.Controls;

/// <summary>A short message shown at the bottom while IsToastVisible is true.</summary>
public class ToastControl : UserControl
{
    public static readonly DependencyProperty ToastMessageProperty = DependencyProperty.Register(
        nameof(ToastMessage), typeof(string), typeof(ToastControl), new PropertyMetadata("", (d, e) => ((ToastControl)d)._Text.Text = (string)e.NewValue ?? ""));

    public static readonly DependencyProperty IsToastVisibleProperty = DependencyProperty.Register(
        nameof(IsToastVisible), typeof(bool), typeof(ToastControl), new PropertyMetadata(false, (d, e) => ((ToastControl)d).Visibility = (bool)e.NewValue ? Visibility.Visible : Visibility.Collapsed));

    private readonly TextBlock _Text = new() { Foreground = Brushes.White, Margin = new Thickness(10, 5, 10, 5), TextWrapping = TextWrapping.Wrap };

    public ToastControl()
    {
        VerticalAlignment = VerticalAlignment.Bottom;
        HorizontalAlignment = HorizontalAlignment.Center;
        Content = new Border { Background = new SolidColorBrush(Color.FromArgb(200, 40, 40, 40)), CornerRadius = new CornerRadius(3), Margin = new Thickness(10), Child = _Text };
        Visibility = Visibility.Collapsed;
    }

    public string ToastMessage { get => (string)GetValue(ToastMessageProperty); set => SetValue(ToastMessageProperty, value); }

    public bool IsToastVisible { get => (bool)GetValue(IsToastVisibleProperty); set => SetValue(IsToastVisibleProperty, value); }
}
