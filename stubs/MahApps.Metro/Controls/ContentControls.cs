// Stand-in for the MahApps.Metro package: only the members SiMon uses.
// Plain content controls: MetroContentControl, ContentControlEx, Tile (Title), Flyout (013 detail flyout).
using System.Windows;
using System.Windows.Controls;

namespace MahApps.Metro.Controls
{
    public class MetroContentControl : ContentControl
    {
    }

    public class ContentControlEx : ContentControl
    {
    }

    public class Tile : Button
    {
        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register(nameof(Title), typeof(string), typeof(Tile), new PropertyMetadata(null));

        public string Title
        {
            get => (string)GetValue(TitleProperty);
            set => SetValue(TitleProperty, value);
        }
    }

    public class Flyout : HeaderedContentControl
    {
    }
}
