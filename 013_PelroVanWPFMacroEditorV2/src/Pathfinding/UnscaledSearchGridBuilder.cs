/*
 * Builds the search grid at full resolution first and shrinks it afterwards. The grid starts with
 * every cell open (1). Each child's exclusion map is then stamped at its unscaled position in list
 * order, so later items overwrite earlier ones where they overlap. The result is reduced by
 * ScaleFactor, in parallel unless that is turned off, and the duration of each phase is written to
 * Trace.
 */
using System.Collections.Generic;
using System.Diagnostics;

namespace PelroVan.WPF.MacroEditorV2.Pathfinding;

public class UnscaledSearchGridBuilder : SearchGridBuilder
{
  private readonly bool _ParallelIfPossible;

  public UnscaledSearchGridBuilder(bool parallelIfPossible = true)
  {
    _ParallelIfPossible = parallelIfPossible;
  }

  internal override SearchGrid BuildSearchGrid(Dimension2D gridDimensions, List<PositionAndDimensionWithExclusions2D> childElements)
  {
    int width = gridDimensions.X;
    int height = gridDimensions.Y;

    Stopwatch sw = new();

    sw.Start();
    var searchGridUnscaled = InitialiseGrid(width, height);
    sw.Stop();
    Trace.TraceInformation($"Initialising the grid took {sw.ElapsedMilliseconds} ms");

    sw.Restart();
    foreach (var positionAndDimension in childElements)
    {
      // False is passed because this array is at full resolution; the only scaling happens once,
      // afterwards.
      MarkItemBlocked(searchGridUnscaled, positionAndDimension, false);
    }
    sw.Stop();
    Trace.TraceInformation($"Marking {childElements.Count} items blocked took {sw.ElapsedMilliseconds} ms");
    sw.Restart();

    // Both paths fill every target cell through SetGridValue; the flag only chooses
    // Parallel.ForEach over nested loops.
    var searchGridScaled = _ParallelIfPossible 
      ? ScaleDownInParallel(searchGridUnscaled) 
      : ScaleDown(searchGridUnscaled);

    sw.Stop();
    Trace.TraceInformation($"Scaling down the grid took {sw.ElapsedMilliseconds} ms");

    return new SearchGrid(searchGridScaled);
  }
}
