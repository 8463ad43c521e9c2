using System.Windows;
using System.Windows.Media;
using PelroVan.WPF.Models;

// Geometry helpers of the editor lines (smart lines, bend points, snapping, hit tests),
// written from what the line controls of the macro editor call.

namespace PelroVan.WPF.Models
{
    /// <summary>
    /// Hit area of a line piece; <see cref="Geometry"/> is drawn (wide, transparent) to catch the mouse,
    /// <see cref="Tag"/> tells which piece it belongs to.
    /// </summary>
    public class Collider
    {
        public Collider(Geometry geometry) => Geometry = geometry;

        public Geometry Geometry { get; }

        public object? Tag { get; set; }
    }

    public class PathCollider(Geometry geometry) : Collider(geometry);

    /// <summary>
    /// Circle used for hit tests (the eraser)
    /// </summary>
    public class CircleCollider(Point center, double radius) : Collider(new EllipseGeometry(center, radius, radius))
    {
        public Point Center { get; } = center;

        public double Radius { get; } = radius;
    }

    /// <summary>
    /// Bend point of a segmented line; <see cref="DisplayX"/>/<see cref="DisplayY"/> place its indicator
    /// (the offset function centres it), <see cref="NeighbourPoints"/> are the points it snaps against.
    /// </summary>
    public class DisplayPoint(Point point, Func<double, double> offsetFunction) : CommunityToolkit.Mvvm.ComponentModel.ObservableObject
    {
        private Point _Point = point;
        private bool _IsVisible;

        public Point Point
        {
            get => _Point;
            set
            {
                if (!SetProperty(ref _Point, value)) return;
                OnPropertyChanged(nameof(DisplayX));
                OnPropertyChanged(nameof(DisplayY));
            }
        }

        public double DisplayX => offsetFunction(Point.X);

        public double DisplayY => offsetFunction(Point.Y);

        public bool IsVisible
        {
            get => _IsVisible;
            set => SetProperty(ref _IsVisible, value);
        }

        public List<Point> NeighbourPoints { get; } = [];

        public void UpdateNeighbours(IEnumerable<Point> points)
        {
            NeighbourPoints.Clear();
            NeighbourPoints.AddRange(points);
        }
    }
}

namespace PelroVan.WPF.Static
{
    /// <summary>
    /// Straight line from <see cref="Start"/> to <see cref="End"/>
    /// </summary>
    public record SLine(Point Start, Point End);

    public static class Distances
    {
        /// <summary>
        /// Distance of <paramref name="point"/> to the segment from <paramref name="start"/> to <paramref name="end"/>;
        /// <paramref name="closest"/> is the nearest point on the segment.
        /// </summary>
        public static double FindDistanceToSegment(Point point, Point start, Point end, out Point closest)
        {
            Vector segment = end - start;
            double lengthSquared = segment.LengthSquared;
            double t = lengthSquared == 0 ? 0 : Math.Clamp(Vector.Multiply(point - start, segment) / lengthSquared, 0, 1);
            closest = start + segment * t;
            return (point - closest).Length;
        }
    }

    public static class Collisions
    {
        public static bool LineCircle(SLine line, CircleCollider circle)
            => Distances.FindDistanceToSegment(circle.Center, line.Start, line.End, out _) <= circle.Radius;

        public static bool LineRect(SLine line, Rect rect)
        {
            if (rect.Contains(line.Start) || rect.Contains(line.End)) return true;
            Point[] corners = [rect.TopLeft, rect.TopRight, rect.BottomRight, rect.BottomLeft];
            for (int i = 0; i < 4; i++)
            {
                if (SegmentsIntersect(line.Start, line.End, corners[i], corners[(i + 1) % 4])) return true;
            }
            return false;
        }

        private static bool SegmentsIntersect(Point a, Point b, Point c, Point d)
        {
            static double Cross(Vector v, Vector w) => v.X * w.Y - v.Y * w.X;
            double d1 = Cross(b - a, c - a), d2 = Cross(b - a, d - a), d3 = Cross(d - c, a - c), d4 = Cross(d - c, b - c);
            return d1 * d2 <= 0 && d3 * d4 <= 0;
        }
    }
}

namespace PelroVan.WPF.Helper
{
    using PelroVan.WPF.Static;

    public enum SnappingDirection
    {
        None,
        Vertical,
        Horizontal,
        Both
    }

    /// <summary>
    /// One piece of a line: its corner points, the <see cref="PathSegment"/> (without the start point) and
    /// the <see cref="Geometry"/> of the whole piece.
    /// </summary>
    public class SmartLineProperties
    {
        public SmartLineProperties(IReadOnlyList<Point> points)
        {
            Points = points;
            PathSegment = new PolyLineSegment(points.Skip(1), true);
            Geometry = new PathGeometry([new PathFigure(points[0], [new PolyLineSegment(points.Skip(1), true)], false)]);
        }

        public IReadOnlyList<Point> Points { get; }

        public PathSegment PathSegment { get; }

        public Geometry Geometry { get; }
    }

    /// <summary>
    /// Builds right-angled ("smart") lines: horizontally out of the start, vertically at half the way, horizontally into the end.
    /// </summary>
    public class SmartLineBuilder
    {
        public Brush Stroke { get; set; } = Brushes.Black;

        public SmartLineProperties BuildSmartLine(Point start, Point end)
        {
            double middleX = start.X + (end.X - start.X) / 2;
            return new SmartLineProperties([start, new Point(middleX, start.Y), new Point(middleX, end.Y), end]);
        }

        /// <summary>
        /// One hit area per straight part of the line
        /// </summary>
        public List<Collider> CreateCollider(SmartLineProperties properties)
        {
            List<Collider> result = [];
            for (int i = 1; i < properties.Points.Count; i++)
            {
                result.Add(new PathCollider(new LineGeometry(properties.Points[i - 1], properties.Points[i])) { Tag = i - 1 });
            }
            return result;
        }

        public static SmartLineProperties CreateStraightPathProperties(Point start, Point end) => new([start, end]);

        public static double GetLineLength(SmartLineProperties properties)
        {
            double length = 0;
            for (int i = 1; i < properties.Points.Count; i++) length += (properties.Points[i] - properties.Points[i - 1]).Length;
            return length;
        }

        /// <summary>
        /// The point at <paramref name="percent"/> (0..1) of the drawn length
        /// </summary>
        public static Point GetLinePosition(SmartLineProperties properties, double percent)
        {
            double remaining = GetLineLength(properties) * Math.Clamp(percent, 0, 1);
            for (int i = 1; i < properties.Points.Count; i++)
            {
                Vector part = properties.Points[i] - properties.Points[i - 1];
                if (remaining <= part.Length)
                    return part.Length == 0 ? properties.Points[i] : properties.Points[i - 1] + part * (remaining / part.Length);
                remaining -= part.Length;
            }
            return properties.Points[^1];
        }

        public static Point GetLineCenter(SmartLineProperties properties) => GetLinePosition(properties, 0.5);

        public static Point FindNearestPoint(SmartLineProperties properties, Point point)
        {
            Point best = properties.Points[0];
            double bestDistance = double.MaxValue;
            for (int i = 1; i < properties.Points.Count; i++)
            {
                double distance = Distances.FindDistanceToSegment(point, properties.Points[i - 1], properties.Points[i], out Point closest);
                if (distance >= bestDistance) continue;
                bestDistance = distance;
                best = closest;
            }
            return best;
        }
    }

    /// <summary>
    /// A point with arms along the axes (lengths to min/max X and Y); a moved point near an arm snaps onto it.
    /// </summary>
    public class SnappingPoint(Point point, double minX, double minY, double maxX, double maxY)
    {
        public Point Point { get; } = point;

        public bool CanSnap(Point current, out Point snappedPoint, out SnappingDirection direction, double snappingDistance)
        {
            bool onVertical = Math.Abs(current.X - Point.X) <= snappingDistance && current.Y >= Point.Y - minY && current.Y <= Point.Y + maxY;
            bool onHorizontal = Math.Abs(current.Y - Point.Y) <= snappingDistance && current.X >= Point.X - minX && current.X <= Point.X + maxX;
            direction = onVertical && onHorizontal ? SnappingDirection.Both
                : onVertical ? SnappingDirection.Vertical
                : onHorizontal ? SnappingDirection.Horizontal
                : SnappingDirection.None;
            snappedPoint = new Point(onVertical ? Point.X : current.X, onHorizontal ? Point.Y : current.Y);
            return direction != SnappingDirection.None;
        }
    }
}
