using System.Collections.Generic;
using System.Windows;

namespace PelroVan.WPF.MacroEditorV2.Models;
/// <summary>
/// Stores the list of segment points of an editor path connection and whether it uses smart lines.
/// </summary>
public class ExtendedEditorPathProperties
{
    public List<Point> SegmentPoints { get; } = new();
    public bool UsesSmartLines { get; set; }


    /// <summary>
    /// The points are copied into this object's own list, so later changes to the source sequence
    /// do not affect the path.
    /// </summary>
    public ExtendedEditorPathProperties(IEnumerable<Point> points = null)
    {
        if (points != null)
            SegmentPoints.AddRange(points);

    }
}
