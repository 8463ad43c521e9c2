/*
 * Runs a grid path search and prepares its output for drawing. SearchPath scales source and target
 * down by a factor of 3 and passes them with the grid to PathFindingFactory under the algorithm
 * chosen in the settings. It then scales each found cell back up to its center and, when
 * compression is on, passes the list through CompressPath. CompressPath drops repeated points and
 * collapses straight horizontal or vertical runs to their ends. The CreatePathGeometry overloads
 * turn a coordinate list into one open WPF PathGeometry.
 */
using OneOf;
using OneOf.Types;
using SiMon_Common;
using SiMon_Common.Extensions;
using SiMon_Common.ReturnValues;
using System.Diagnostics;
using System.Windows;
using System.Windows.Media;
namespace PelroVan.WPF.MacroEditorV2.Pathfinding;
public class PathFindingFacade
{
    public PathFindingFacade()
    {
        _Factory = new PathFindingFactory();
    }
    private readonly IPathFindingFactory _Factory;
    /// <summary>
    /// On failure the error is traced with its full exception and returned as the result. On
    /// success the path is back in the caller's coordinate space.
    /// </summary>
    public SearchResult SearchPath(SearchGrid searchGrid, Coordinate2D source, Coordinate2D target, PathFindingSettings? settings = null)
    {
        if (settings == null)
            settings = PathFindingSettings.Default;
        // Source and target must use the same factor 3 that scales the found path back up, or the
        // drawn path would be offset from them.
        var downScaledSource = source.ToScaledDownCoordinate(3);
        var downScaledTarget = target.ToScaledDownCoordinate(3);
        var parameter = new PathFindingParameter(searchGrid, downScaledSource, downScaledTarget);
        var result = _Factory.Search(parameter, settings.Algorithm);
        if (result.TryPickT1(out var error, out var successResult))
        {
            Trace.TraceError(error.Value.ToDialogString(fullException: true));
            return error;
        }
        successResult = result.AsT0;
        var path = successResult.Value;
        var resultCoordinatesScaled = path.Select(x => x.ToScaledUpCoordinate(3, SearchGridBuilderExtensions.ScaleUpPosition.Center));
        var resultCoordinates = resultCoordinatesScaled.ToList();
        if (!settings.CompressPath)
            return resultCoordinatesScaled.ToList().AsSuccess();
        var compressedResult = CompressPath(resultCoordinates);
        return compressedResult.AsSuccess();
    }

    /// <summary>
    /// Keeps each point unless it repeats the one before it or lies inside a straight run; of a run
    /// only the first and last points stay. Example: (0,0),(0,1),(0,2),(1,2) gives
    /// (0,0),(0,2),(1,2): the X run from (0,0) counts two matches, so (0,2) is added and the loop
    /// jumps to it, and then the Y run adds (1,2). An empty list yields an empty result.
    /// </summary>
    public List<Coordinate2D> CompressPath(List<Coordinate2D> coordinates)
    {
        List<Coordinate2D> compressedPath = new();
        int currentIndex = 0;
        // Set when the loop jumps onto a point that is already added (a run's end) or is a
        // duplicate, so that point is not added again.
        var ignoreCurrentElement = false;
        while (currentIndex < coordinates.Count)
        {
            var currentCoordinate = coordinates[currentIndex];
            var remainingCoordinates = coordinates.Count - (currentIndex + 1);
            if (!ignoreCurrentElement)
            {
                compressedPath.Add(currentCoordinate);
            }
            else
            {
                ignoreCurrentElement = false;
            }
            if (remainingCoordinates == 0)
            {
                break;
            }
            var followingCoordinate = coordinates[currentIndex + 1];
            // Points sharing neither row nor column, such as diagonal steps, are kept, and the
            // loop advances by one.
            if (!followingCoordinate.AnyCoordinateMatches(currentCoordinate))
            {
                currentIndex++;
                continue;
            }
            // Duplicates are checked first because an equal point also matches on X and Y. For
            // example, (0,0),(0,0),(1,1) jumps to the second (0,0), skips it, and yields
            // (0,0),(1,1).
            var itemsEqualTo = CountItemsEqualTo(coordinates, currentCoordinate, currentIndex);
            if (itemsEqualTo != 0)
            {
                var newIndex = IncrementLoopIndexBySkippingElements(currentIndex, itemsEqualTo) - 1;
                ignoreCurrentElement = true;
                currentIndex = newIndex;
                continue;
            }

            var itemsWithMatchingX = CountItemsWithMatchingX(coordinates, currentCoordinate, currentIndex);
            if (itemsWithMatchingX != 0)
            {
                //Adding the last element manually, since it changes the direction
                AddLastMatchingItemToCollection(coordinates, compressedPath, currentIndex, itemsWithMatchingX);
                var newIndex = IncrementLoopIndexBySkippingElements(currentIndex, itemsWithMatchingX) - 1;
                ignoreCurrentElement = true;
                currentIndex = newIndex;
                continue;
            }
            var itemsWithMatchingY = CountItemsWithMatchingY(coordinates, currentCoordinate, currentIndex);
            if (itemsWithMatchingY != 0)
            {
                //Adding the last element manually, since it changes the direction
                AddLastMatchingItemToCollection(coordinates, compressedPath, currentIndex, itemsWithMatchingY);
                var newIndex = IncrementLoopIndexBySkippingElements(currentIndex, itemsWithMatchingY) - 1;
                ignoreCurrentElement = true;
                currentIndex = newIndex;
                continue;
            }

            currentIndex++;
        }

        return compressedPath;
    }

    /// <summary>
    /// Adds the point that ends the run of matchingItems points after currentIndex; the run must
    /// lie inside the list.
    /// </summary>
    private static void AddLastMatchingItemToCollection(List<Coordinate2D> coordinates,
        List<Coordinate2D> resultCollection, int currentIndex, int matchingItems)
    {
        var lastIndex = currentIndex + matchingItems;
        var lastItem = coordinates[lastIndex];
        resultCollection.Add(lastItem);
    }

    /// <summary>
    /// Gives the index just past the run; callers subtract 1 so the loop lands on the run's last
    /// point.
    /// </summary>
    internal static int IncrementLoopIndexBySkippingElements(int currentIndex, int itemsToSkip) => currentIndex + 1 + itemsToSkip;


    internal static int CountItemsEqualTo(List<Coordinate2D> coordinates, Coordinate2D currentCoordinate, int currentIndex)
        => CountItemsDynamically(coordinates, currentCoordinate, currentIndex, (c1, c2) => c1.IsEqualTo(c2));

    internal static int CountItemsWithMatchingX(List<Coordinate2D> coordinates, Coordinate2D currentCoordinate, int currentIndex)
        => CountItemsDynamically(coordinates, currentCoordinate, currentIndex, (c1, c2) => c1.XMatches(c2));

    internal static int CountItemsWithMatchingY(List<Coordinate2D> coordinates, Coordinate2D currentCoordinate, int currentIndex)
        => CountItemsDynamically(coordinates, currentCoordinate, currentIndex, (c1, c2) => c1.YMatches(c2));

    /// <summary>
    /// Counts consecutive points after currentIndex that pass the check against the current
    /// coordinate, not against their neighbour, and stops at the first failure. An index at or past
    /// the end gives 0.
    /// </summary>
    internal static int CountItemsDynamically(List<Coordinate2D> coordinates, Coordinate2D currentCoordinate, int currentIndex,
        Func<Coordinate2D, Coordinate2D, bool> equalityCheck)
    {
        if (coordinates.Count <= currentIndex)
            return 0;
        int itemsCount = 0;

        for (int i = currentIndex + 1; i < coordinates.Count; i++)
        {
            var coordinate = coordinates[i];
            if (!equalityCheck(currentCoordinate, coordinate))
            {
                break;
            }
            itemsCount++;
        }
        return itemsCount;
    }

    /// <summary>
    /// Builds one open, stroked figure from startPoint through every coordinate to endPoint; with
    /// an empty list it is a single straight line.
    /// </summary>
    public PathGeometry CreatePathGeometry(List<Coordinate2D> coordinates, Point startPoint, Point endPoint)
    {
        List<LineSegment> lineSegments = new List<LineSegment>();
        foreach (var coordinate in coordinates)
        {
            lineSegments.Add(new LineSegment(coordinate.ToPoint(), true));
        }
        lineSegments.Add(new(endPoint, true));
        var pathFigure = new PathFigure(startPoint, lineSegments, false);
        return new PathGeometry(new[] { pathFigure });
    }
    /// <summary>
    /// The first coordinate becomes the figure's start. Fewer than two points cannot form a line,
    /// so an empty geometry is returned.
    /// </summary>
    public PathGeometry CreatePathGeometry(List<Coordinate2D> coordinates)
    {
        if (coordinates.Count < 2)
            return new PathGeometry();
        var startingPoint = coordinates[0];
        var remainingCoordinates = coordinates[1..];
        List<LineSegment> lineSegments = new List<LineSegment>();
        foreach (var coordinate in remainingCoordinates)
        {
            lineSegments.Add(new LineSegment(coordinate.ToPoint(), true));
        }
        var pathFigure = new PathFigure(startingPoint.ToPoint(), lineSegments, false);
        return new PathGeometry(new[] { pathFigure });
    }
}
