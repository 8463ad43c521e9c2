using System.Windows.Media;
using OxyPlot;

namespace PelroVan.WPF.Business;

/// <summary>
/// Turns colour strings as users write them in XAML attributes ("Red", "#RRGGBB", "#AARRGGBB")
/// into WPF colours/brushes and OxyPlot colours, and colours back into "#AARRGGBB" strings.
/// Strings that cannot be read give no colour (null), so callers choose their own fallback.
/// </summary>
public static class ColorParser
{
    public static Color? ParseStringColorToColor(string colorString)
    {
        if (string.IsNullOrWhiteSpace(colorString)) return null;
        try
        {
            return (Color)ColorConverter.ConvertFromString(colorString.Trim());
        }
        catch (FormatException)
        {
            return null;
        }
    }

    /// <summary>With <paramref name="alpha"/> given, the colour gets that opacity instead of its own.</summary>
    /// <summary>Null for an unreadable string.</summary>
    public static SolidColorBrush ParseStringColorToBrush(string colorString, byte? alpha = null)
    {
        var parsed = ParseStringColorToColor(colorString);
        if (!parsed.HasValue) return null;
        var color = parsed.Value;
        if (alpha.HasValue) color.A = alpha.Value;
        return new SolidColorBrush(color);
    }

    /// <summary>OxyColors.Automatic for an unreadable string (OxyPlot then picks the colour).</summary>
    public static OxyColor ParseStringColorToOxyColor(string colorString)
    {
        var parsed = ParseStringColorToColor(colorString);
        return parsed.HasValue ? ColorToOxyColor(parsed.Value) : OxyColors.Automatic;
    }

    /// <summary>Null for an unreadable string.</summary>
    public static string ParseStringColorToHex(string colorString)
    {
        var parsed = ParseStringColorToColor(colorString);
        return parsed.HasValue ? ParseColorToHex(parsed.Value) : null;
    }

    public static string ParseColorToHex(Color color) => $"#{color.A:X2}{color.R:X2}{color.G:X2}{color.B:X2}";

    public static OxyColor ColorToOxyColor(Color color) => OxyColor.FromArgb(color.A, color.R, color.G, color.B);

    public static SolidColorBrush ColorToSolidColorBrush(Color color) => new(color);
}
