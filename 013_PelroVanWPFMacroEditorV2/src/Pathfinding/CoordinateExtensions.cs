/*
 * Extension helpers for Coordinate2D: equality and per-axis matching, coordinate and offset
 * addition, conversion to and from WPF Point, and straight-line and grid distances. The Add
 * overloads on the lists let collection initializers fill coordinates and rectangles directly from
 * plain integers.
 */
using System.Windows;
namespace PelroVan.WPF.MacroEditorV2.Pathfinding;
public static class CoordinateExtensions
{
    public static bool IsEqualTo(this Coordinate2D c1, Coordinate2D c2)
    {
        return c1.X == c2.X && c1.Y == c2.Y;
    }
    public static Coordinate2D AddOffset(this Coordinate2D coordinate, Offset2D offset)
    {
        return new Coordinate2D(coordinate.X + offset.X, coordinate.Y + offset.Y);
    }

    public static void Add(this List<PositionAndDimension2D> items, int x, int y, int width, int height)
        => items.Add(new PositionAndDimension2D(new(x, y), new(width, height)));

    public static Coordinate2D Add(this Coordinate2D item1, Coordinate2D item2)
        => new(item1.X + item2.X, item1.Y + item2.Y);

    public static void Add(this List<Coordinate2D> items, int x, int y)
        => items.Add(new(x, y));
    public static void Add(this List<PositionAndDimensionWithExclusions2D> items, int x, int y, int width, int height, List<PositionAndDimension2D>? exclusions = null)
        => items.Add(new(new PositionAndDimension2D(new(x, y), new(width, height)), exclusions));
    public static Point ToPoint(this Coordinate2D coordinate)
        => new Point(coordinate.X, coordinate.Y);
    /// <summary>
    /// The double-to-int cast truncates toward zero, so 2.9 becomes 2 and -1.5 becomes -1.
    /// </summary>
    public static Coordinate2D ToCoordinate2D(this Point point)
        => new Coordinate2D((int)point.X, (int)point.Y);
    #region Matching Coordinates

    public static bool XMatches(this Coordinate2D c1, Coordinate2D c2)
        => c1.X == c2.X;

    public static bool YMatches(this Coordinate2D c1, Coordinate2D c2)
        => c1.Y == c2.Y;

    /// <summary>
    /// True when both points lie on one horizontal or vertical line; CompressPath relies on this to
    /// find straight runs.
    /// </summary>
    public static bool AnyCoordinateMatches(this Coordinate2D c1, Coordinate2D c2)
        => c1.XMatches(c2) || c1.YMatches(c2);

    #endregion
    #region Distance Calculations
    public static double EuclideanDistance(this Coordinate2D source, Coordinate2D destination)
        => Math.Sqrt(Math.Pow(source.X - destination.X, 2) + Math.Pow(source.Y - destination.Y, 2));

    /// <summary>
    /// From (0,0) to (3,4) this gives 7, while EuclideanDistance gives 5.
    /// </summary>
    public static double ManhattanDistance(this Coordinate2D source, Coordinate2D destination)
        => Math.Abs(source.X - destination.X) + Math.Abs(source.Y - destination.Y);
    #endregion
}
