using System.Windows;

namespace PelroVan.WPF.MacroEditorV2.Controls.Lines
{
    /// <summary>
    /// Represents a line which has a collection of points that are used to create multiple <see cref="System.Windows.Media.LineSegment"/>s.
    /// </summary>
    public interface ISegmentedLine
    {
        /// <summary>
        /// Adds an offset to all of the points that make the segments of this line.
        /// </summary>
        void AddOffsetToSegmentPoints(double horizontalOffset,
            double verticalOffset);
    }
}
