using System.Windows.Media.Imaging;
using SiMon_Classes;

namespace RenreNo.WPF.Business.Visual;

/// <summary>
/// Decodes the stored bytes of an image into a frozen BitmapImage when it has none yet.
/// </summary>
internal static class ImageMemoryLoader
{
    internal static void LoadImageIfNecessary(clsBilder image)
    {
        if (image.LoadedImage is BitmapImage || image.Binary is not { Length: > 0 } binary) return;

        using var stream = new MemoryStream(binary);
        var bitmap = new BitmapImage();
        bitmap.BeginInit();
        bitmap.CacheOption = BitmapCacheOption.OnLoad;
        bitmap.StreamSource = stream;
        bitmap.EndInit();
        bitmap.Freeze();
        image.LoadedImage = bitmap;
    }
}
