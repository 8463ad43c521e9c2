using System.Windows;

namespace PelroVan.WPF.Extensions;

public static class ClipboardExtensions
{
    /// <summary>Puts the text on the clipboard; False when the clipboard is busy or the text is null.</summary>
    public static bool ToClipboard(this string text)
    {
        if (text == null) return false;
        try
        {
            Clipboard.SetText(text);
            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }
}
