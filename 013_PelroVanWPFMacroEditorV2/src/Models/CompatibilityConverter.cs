using System.Windows;
using System.Windows.Media;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2
{
    /// <summary>
    /// Converts between the WPF types of the editor controls and the plain types stored in the editor cache
    /// (points, font weights, colour strings).
    /// </summary>
    public static class CompatibilityConverter
    {
        public static Point2D ToPoint2D(this Point point) => new(point.X, point.Y);

        public static Point ToPoint(this Point2D point) => new(point.X, point.Y);

        public static CommonFontWeight ToCommon(this FontWeight fontWeight) => new(fontWeight.ToOpenTypeWeight());

        /// <summary>
        /// An unset weight (0) is read as normal
        /// </summary>
        public static FontWeight FromCommon(this CommonFontWeight fontWeight)
            => fontWeight.OpenTypeWeight <= 0 ? FontWeights.Normal : FontWeight.FromOpenTypeWeight(fontWeight.OpenTypeWeight);

        /// <summary>
        /// Reads a colour stored with Color.ToString() ("#AARRGGBB"); an empty or unreadable string gives transparent
        /// </summary>
        public static Color FromHex(this string? hex)
        {
            if (string.IsNullOrWhiteSpace(hex)) return Colors.Transparent;
            try
            {
                return (Color)ColorConverter.ConvertFromString(hex);
            }
            catch (FormatException)
            {
                return Colors.Transparent;
            }
        }
    }
}
