using System.Windows;

namespace SiMon_ValueViewer.Library;

/// <summary>
/// Hands HandyControl styles to XAML of other assemblies ({x:Static HandyControlBridge.Current}):
/// looks them up in the application resources, so no HandyControl theme has to be merged there.
/// </summary>
public class HandyControlBridge
{
    public static HandyControlBridge Current { get; } = new();

    public Style HandyContolCarouselStyleKey => Application.Current?.TryFindResource("CarouselBaseStyle") as Style;
}
