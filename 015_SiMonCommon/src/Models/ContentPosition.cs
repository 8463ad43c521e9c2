namespace SiMon_Common.Models;

/// <summary>
/// Where a workspace's content was scrolled to and its zoom; Default is the unscrolled, unzoomed view.
/// </summary>
public record ContentPosition(double X, double Y, double Zoom)
{
    public static ContentPosition Default { get; } = new(0, 0, 1);
}
