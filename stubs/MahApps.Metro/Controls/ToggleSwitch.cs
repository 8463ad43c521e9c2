// Stand-in for the MahApps.Metro package: only the members SiMon uses.
// ToggleSwitch: IsOn/OnContent/OffContent (simonDashboardItemOptions.xaml) and IsChecked (SimonDiagramOptions.xaml,
// the older name of the same switch state); the two are kept equal.
using System.Windows;
using System.Windows.Controls;

namespace MahApps.Metro.Controls
{
    /// <summary>
    /// This stub has no template, so the switch draws nothing and clicking does not toggle it. IsOn
    /// and IsChecked change only through code or bindings, and a null IsChecked sets IsOn to false.
    /// </summary>
    public class ToggleSwitch : HeaderedContentControl
    {
        public static readonly DependencyProperty IsOnProperty =
            DependencyProperty.Register(nameof(IsOn), typeof(bool), typeof(ToggleSwitch),
                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnIsOnChanged));

        public static readonly DependencyProperty IsCheckedProperty =
            DependencyProperty.Register(nameof(IsChecked), typeof(bool?), typeof(ToggleSwitch),
                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnIsCheckedChanged));

        public static readonly DependencyProperty OnContentProperty =
            DependencyProperty.Register(nameof(OnContent), typeof(object), typeof(ToggleSwitch), new PropertyMetadata("On"));

        public static readonly DependencyProperty OffContentProperty =
            DependencyProperty.Register(nameof(OffContent), typeof(object), typeof(ToggleSwitch), new PropertyMetadata("Off"));

        public bool IsOn
        {
            get => (bool)GetValue(IsOnProperty);
            set => SetValue(IsOnProperty, value);
        }

        public bool? IsChecked
        {
            get => (bool?)GetValue(IsCheckedProperty);
            set => SetValue(IsCheckedProperty, value);
        }

        public object OnContent
        {
            get => GetValue(OnContentProperty);
            set => SetValue(OnContentProperty, value);
        }

        public object OffContent
        {
            get => GetValue(OffContentProperty);
            set => SetValue(OffContentProperty, value);
        }

        private static void OnIsOnChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) =>
            d.SetCurrentValue(IsCheckedProperty, (bool?)(bool)e.NewValue);

        private static void OnIsCheckedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) =>
            d.SetCurrentValue(IsOnProperty, ((bool?)e.NewValue) == true);
    }
}
