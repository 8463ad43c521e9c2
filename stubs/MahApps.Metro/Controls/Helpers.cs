// Stand-in for the MahApps.Metro package: only the members SiMon uses.
// Attached properties set in XAML: TextBoxHelper.Watermark/ClearTextButton/UseFloatingWatermark, ControlsHelper.MouseOverBorderBrush.
using System.Windows;
using System.Windows.Media;

namespace MahApps.Metro.Controls
{
    /// <summary>
    /// These attached properties only store values. No styles or callbacks stand behind them, so no
    /// watermark or clear button appears, where the library's text box styles would show them.
    /// </summary>
    public static class TextBoxHelper
    {
        public static readonly DependencyProperty WatermarkProperty =
            DependencyProperty.RegisterAttached("Watermark", typeof(string), typeof(TextBoxHelper), new FrameworkPropertyMetadata(string.Empty));

        public static readonly DependencyProperty ClearTextButtonProperty =
            DependencyProperty.RegisterAttached("ClearTextButton", typeof(bool), typeof(TextBoxHelper), new FrameworkPropertyMetadata(false));

        public static readonly DependencyProperty UseFloatingWatermarkProperty =
            DependencyProperty.RegisterAttached("UseFloatingWatermark", typeof(bool), typeof(TextBoxHelper), new FrameworkPropertyMetadata(false));

        public static string GetWatermark(DependencyObject obj) => (string)obj.GetValue(WatermarkProperty);
        public static void SetWatermark(DependencyObject obj, string value) => obj.SetValue(WatermarkProperty, value);

        public static bool GetClearTextButton(DependencyObject obj) => (bool)obj.GetValue(ClearTextButtonProperty);
        public static void SetClearTextButton(DependencyObject obj, bool value) => obj.SetValue(ClearTextButtonProperty, value);

        public static bool GetUseFloatingWatermark(DependencyObject obj) => (bool)obj.GetValue(UseFloatingWatermarkProperty);
        public static void SetUseFloatingWatermark(DependencyObject obj, bool value) => obj.SetValue(UseFloatingWatermarkProperty, value);
    }

    public static class ControlsHelper
    {
        public static readonly DependencyProperty MouseOverBorderBrushProperty =
            DependencyProperty.RegisterAttached("MouseOverBorderBrush", typeof(Brush), typeof(ControlsHelper), new FrameworkPropertyMetadata(Brushes.Transparent));

        public static Brush GetMouseOverBorderBrush(DependencyObject obj) => (Brush)obj.GetValue(MouseOverBorderBrushProperty);
        public static void SetMouseOverBorderBrush(DependencyObject obj, Brush value) => obj.SetValue(MouseOverBorderBrushProperty, value);
    }
}
