using System.Windows;
using System.Windows.Input;

namespace PelroVan.WPF.Helper;

/// <summary>
/// Watches the touch points on an element: two fingers allow scaling (pinch), one finger allows panning.
/// </summary>
public class GestureDetector
{
    private readonly HashSet<int> _TouchIds = new();

    public GestureDetector(UIElement element)
    {
        element.TouchDown += (s, e) => _TouchIds.Add(e.TouchDevice.Id);
        element.TouchUp += (s, e) => _TouchIds.Remove(e.TouchDevice.Id);
        element.LostTouchCapture += (s, e) => _TouchIds.Remove(e.TouchDevice.Id);
    }

    public bool IsPanningAllowed => _TouchIds.Count == 1;

    public bool IsScalingAllowed => _TouchIds.Count >= 2;
}
