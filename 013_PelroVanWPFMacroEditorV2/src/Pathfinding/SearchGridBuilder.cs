/*
 * Turns the framework elements laid out in a WPF Grid into a pathfinding grid of ints, where 1
 * marks an open cell and 0 a blocked one, and draws such grids as canvases for inspection. The
 * Grid façade measures each child and derives rectangles around its input and output elements, in
 * the child's own coordinates. It then hands the list to the abstract overload that a subclass
 * implements. Subclasses build from the shared helpers: InitialiseGrid creates the array,
 * MarkItemBlocked stamps each item's exclusion map into it, and ScaleDown or ScaleDownInParallel
 * shrinks it. Shrinking turns each 2^ScaleFactor square block into one cell, which is open when
 * any cell in the block is open. All arrays are indexed [x, y], so dimension 0 is the width.
 */
using CommunityToolkit.HighPerformance;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using SiMon_Classes;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace PelroVan.WPF.MacroEditorV2.Pathfinding;

public abstract class SearchGridBuilder
{
  /// <summary>
  /// This is an exponent, not a pixel count: cells are 2^3 = 8 pixels wide, as GetPixelsForFactor
  /// and DrawPathFindingRaster compute it.
  /// </summary>
  public const int ScaleFactor = 3;

  /// <summary>
  /// Receives the Grid's measured size and each child together with its exclusion rectangles, which
  /// are expressed relative to that child's own top-left corner.
  /// </summary>
  internal abstract SearchGrid BuildSearchGrid(Dimension2D gridDimensions, List<PositionAndDimensionWithExclusions2D> childElements);

  #region Façade

  /// <summary>
  /// Builds a searchgrid based on the given grid
  /// </summary>
  /// <param name="grid"></param>
  /// <returns></returns>
  public SearchGrid BuildSearchGrid(Grid grid)
  {
    // This measured size of the Grid itself becomes the width and height of the full-resolution
    // array in the subclass.
    var gridDimensions = grid.ToDimension(false);
    // Children that are not FrameworkElements are skipped, so they never block a path.
    var childsOfGrid = grid.Children.OfType<FrameworkElement>();
    var pathObjects = new List<PositionAndDimensionWithExclusions2D>();

    foreach (var frameworkElement in childsOfGrid)
    {
      var child = frameworkElement.ToPositionAndDimension();
      // Exclusions are areas inside the child's bounds, around its IO elements, that stay open in
      // the search grid.
      var exclusions = GetExclusionsForFrameworkType(frameworkElement, child);

      pathObjects.Add(new PositionAndDimensionWithExclusions2D(child, exclusions));
    }

    // Dispatches to the subclass overload, which decides how items are stamped and scaled.
    return BuildSearchGrid(gridDimensions, pathObjects);
  }

  public static Canvas DrawPathFindingRaster(SearchGrid searchGrid, int scaleFactor = ScaleFactor)
  {
    return DrawPathFindingRaster(searchGrid.Data, scaleFactor);
  }

  public static Canvas DrawPathFindingRaster(int[,] searchGridData, int scaleFactor = ScaleFactor)
  {
    // Converts the exponent into a cell size in pixels: the default 3 gives 8, so a 40x30 grid is
    // drawn as a 320x240 canvas.
    int size = (int)Math.Pow(2, scaleFactor);

    // Value 0 is the blocked marker, so only blocked cells get a red rectangle and open cells show
    // the canvas background.
    return DrawSelectedRaster(searchGridData, 0, size);
  }

  public static Canvas DrawSelectedRaster(int[,] searchGridData, int valueToDraw, int size)
  {
    var sw = new Stopwatch();
    // Timing is logged from the finally block, so it is written even when building the canvas
    // throws.
    try
    {
      sw.Start();

      // Dimension 0 is x and dimension 1 is y, matching how the builders index the array.
      int widthSearchGrid = searchGridData.GetLength(0);
      int heightSearchGrid = searchGridData.GetLength(1);

      Canvas canvas = new()
      {
        Background = Brushes.LightGreen,
        Width = widthSearchGrid * size,
        Height = heightSearchGrid * size
      };

      for (int y = 0; y < heightSearchGrid; y++)
      {
        for (int x = 0; x < widthSearchGrid; x++)
        {
          int value = searchGridData[x, y];

          // Skipped cells get no element, so the light green canvas background shows through
          // instead.
          if (value != valueToDraw)
            continue;

          int myX = x * size;
          int myY = y * size;

          // Tag keeps the raw cell value and the tooltip shows the coordinate and value, so the
          // canvas can be inspected cell by cell.
          Rectangle r = new Rectangle
          {
            Height = size,
            Width = size,
            Fill = Brushes.IndianRed,
            Stroke = Brushes.Black,
            StrokeThickness = 0.5,
            ToolTip = $"{x} x {y}: {value}",
            Tag = value
          };

          Canvas.SetLeft(r, myX);
          Canvas.SetTop(r, myY);

          canvas.Children.Add(r);
        }
      }

      return canvas;
    }
    finally
    {
      sw.Stop();
      Trace.TraceInformation($"Drawing the path finding raster took: {sw.ElapsedMilliseconds} ms");
    }
  }

  /// <summary>
  /// Unlike DrawSelectedRaster, this creates one rectangle per cell, red for 0 and green for any
  /// other value, so a 200x150 grid yields 30,000 rectangles.
  /// </summary>
  public static Canvas DrawFullRaster(int[,] searchGridData, int size)
  {
    var sw = new Stopwatch();
    try
    {
      sw.Start();

      int widthSearchGrid = searchGridData.GetLength(0);
      int heightSearchGrid = searchGridData.GetLength(1);

      Canvas canvas = new()
      {
        Background = Brushes.LightGreen,
        Width = widthSearchGrid * size,
        Height = heightSearchGrid * size
      };

      for (int y = 0; y < heightSearchGrid; y++)
      {
        for (int x = 0; x < widthSearchGrid; x++)
        {
          int value = searchGridData[x, y];

          int myX = x * size;
          int myY = y * size;

          Rectangle r = new Rectangle
          {
            Height = size,
            Width = size,
            Fill = value == 0 ? Brushes.IndianRed : Brushes.LightGreen,
            Stroke = Brushes.Black,
            StrokeThickness = 0.5,
            ToolTip = $"{x} x {y}: {value}",
            Tag = value
          };

          Canvas.SetLeft(r, myX);
          Canvas.SetTop(r, myY);

          canvas.Children.Add(r);
        }
      }

      return canvas;
    }
    finally
    {
      sw.Stop();
      Trace.TraceInformation($"Drawing the path finding raster took: {sw.ElapsedMilliseconds} ms");
    }
  }

  #endregion Façade
  #region Helpers

  /// <summary>
  /// Copies the item's whole exclusion map into the grid at the item's top-left corner: exclusion
  /// areas become 1 and the rest of the item 0. Every covered cell is overwritten, so an item
  /// stamped later replaces the values of an earlier item where they overlap.
  /// </summary>
  internal static void MarkItemBlocked(int[,] grid, PositionAndDimensionWithExclusions2D itemToBlock, bool gridIsDownscaled)
  {
    PositionAndDimension2D itemSpace = itemToBlock.Space;
    List<PositionAndDimension2D> exclusions = itemToBlock.Exclusions;

    //Create grid that fits the itemSpace
    var exclusionGrid = BuildExclusionMap(itemSpace, exclusions);

    //Scale down the item space is needed
    PositionAndDimension2D scaledItemSpace = gridIsDownscaled
      ? itemSpace.ToScaledDownVersion()
      : itemSpace;

    // When the target grid is downscaled, the map is shrunk with the same any-open rule as the
    // search grid, so a block holding any exclusion pixel stays open; the position is scaled
    // separately above.
    int[,] scaledDownExclusionMap = gridIsDownscaled
      ? ScaleDown(exclusionGrid)
      : exclusionGrid;

    //ok, so what to do now? I create the exclusion grid in appropriate size
    //I scaled down the item space to a scale down version (divide by eight and upsale the results) - no "half pixels", should be fine.
    //Now, remove the item space from the grid (exclusion not included!)
    var itemSpaceTopLeft = scaledItemSpace.Position;
    // Loop bounds come from the map and not from the item, so the size of the (possibly scaled)
    // map decides how many cells are written.
    int w = scaledDownExclusionMap.GetLength(0);
    int h = scaledDownExclusionMap.GetLength(1);

    for (int x = 0; x < w; x++)
    {
      for (int y = 0; y < h; y++)
      {
        //Exclusions always have "full pixels", the item space starts whereever it wants
        int pixelX = x + itemSpaceTopLeft.X;
        int pixelY = y + itemSpaceTopLeft.Y;

        // There is no bounds check here: an item that reaches past the grid edge makes this access
        // throw IndexOutOfRangeException instead of being clipped as in the other overload.
        grid[pixelX, pixelY] = scaledDownExclusionMap[x, y];
      }
    }
  }
  /// <summary>
  /// Fills the item's rectangle with blockValue, which is 0 (blocked) by default; BuildExclusionMap
  /// calls it with 1 to open exclusion rectangles. Position and size are scaled down first when the
  /// grid is downscaled.
  /// </summary>
  internal static void MarkItemBlocked(int[,] grid, PositionAndDimension2D itemToBlock, bool gridIsDownscaled, int blockValue = 0)
  {
    Coordinate2D pos = itemToBlock.Position;
    Dimension2D dim = itemToBlock.Dimension;

    if (gridIsDownscaled)
    {
      pos = pos.ToScaledDownCoordinate();
      dim = dim.ToScaledDownDimension();
    }

    int height = dim.Y;
    int width = dim.X;

    for (int y = 0; y < height; y++)
    {
      for (int x = 0; x < width; x++)
      {
        int cX = x + pos.X;
        int cY = y + pos.Y;

        // Cells past the right or bottom edge are not written and the item is clipped. Two
        // warnings are logged for each such cell, so a large overhang produces many trace lines.
        bool marked = BlockGridCoordinate(grid, cX, cY, blockValue);
        if (!marked)
        {
          Trace.TraceWarning("Could not mark item blocked: ");
          // Logs the original item values even when pos and dim were scaled down.
          Trace.TraceWarning($"Item dimensions: {itemToBlock.Dimension.X}/{itemToBlock.Dimension.Y}, Position: {itemToBlock.Position.X}/{itemToBlock.Position.Y}, Pixel coordinate: {cX}/{cY}");
        }
      }
    }
  }

  /// <summary>
  /// Returns false only when x or y lies at or beyond the array's width or height; otherwise it
  /// writes the value and returns true.
  /// </summary>
  internal static bool BlockGridCoordinate(int[,] grid, int x, int y, int blockedValue = 0)
  {
    int gridWidth = grid.GetLength(0);
    int gridHeight = grid.GetLength(1);

    if (x >= gridWidth)
      return false;
    if (y >= gridHeight)
      return false;

    grid[x, y] = blockedValue;
    return true;
  }

  #region Setup Grid Helper

  /// <summary>
  /// Build the exclusion grid, openings are marked with 1, items with 0
  /// </summary>
  /// <param name="itemSpace"></param>
  /// <param name="exclusions"></param>
  /// <returns></returns>
  private static int[,] BuildExclusionMap(PositionAndDimension2D itemSpace, List<PositionAndDimension2D>? exclusions, bool itemSpaceIsUnscaled)
  {
    // The map is sized to the item itself, so exclusions must be in item-local coordinates; it
    // starts with every cell 0 (blocked).
    Dimension2D exclusionSpace = itemSpace.Dimension;
    int height = exclusionSpace.Y;
    int width = exclusionSpace.X;

    var exclusionGrid = InitialiseGrid(width, height, 0);

    if (exclusions != null)
    {
      foreach (var exclusion in exclusions)
      {
        // The flag is passed on as gridIsDownscaled, so true scales each exclusion's position and
        // size down before it is opened with 1.
        MarkItemBlocked(exclusionGrid, exclusion, itemSpaceIsUnscaled, 1);
      }
    }

    return exclusionGrid;
  }

  /// <summary>
  /// Build the exclusion grid, openings are marked with 1, items with 0
  /// </summary>
  /// <param name="itemSpace"></param>
  /// <param name="exclusions"></param>
  /// <returns></returns>
  private static int[,] BuildExclusionMap(PositionAndDimension2D itemSpace, List<PositionAndDimension2D>? exclusions)
  {
    // Item-sized map that starts fully blocked; exclusions are opened with 1 at their unscaled
    // item-local coordinates and clipped at the item's size. Example: for a 100x60 item and an
    // input exclusion at (0, 15) sized 16x60, columns 0–15 of rows 15–59 become 1, and rows 60–74
    // are dropped with warnings.
    Dimension2D exclusionSpace = itemSpace.Dimension;
    int height = exclusionSpace.Y;
    int width = exclusionSpace.X;

    var exclusionGrid = InitialiseGrid(width, height, 0);

    if (exclusions != null)
    {
      foreach (var exclusion in exclusions)
      {
        MarkItemBlocked(exclusionGrid, exclusion, false, 1);
      }
    }

    return exclusionGrid;
  }

  /// <summary>
  /// Initialises the grid
  /// </summary>
  /// <param name="width"></param>
  /// <param name="height"></param>
  /// <param name="initValue"></param>
  /// <returns></returns>
  protected static int[,] InitialiseGrid(int width, int height, int initValue = 1)
  {
    // The array is created as [width, height], so it is indexed [x, y]. Span2D wraps it without
    // copying, so Fill writes every cell, and the default of 1 leaves all cells open.
    var myArray = new int[width, height];

    var span = new Span2D<int>(myArray);
    span.Fill(initValue);

    return myArray;
  }

  #endregion

  #region ScaleDownHelper

  /// <summary>
  /// Returns 2^scaleFactor as an int: 3 gives 8 pixels per downscaled cell.
  /// </summary>
  protected static int GetPixelsForFactor(int scaleFactor = ScaleFactor) => (int)Math.Pow(2, scaleFactor);

  protected static int[,] ScaleDown(int[,] grid, int scaleFactor = ScaleFactor)
  {
    int widthOfGrid = grid.GetLength(0);
    int heightOfGrid = grid.GetLength(1);

    // The target size comes from the int ScaleDown extension, using the same exponent.
    int width = widthOfGrid.ScaleDown(scaleFactor);
    int height = heightOfGrid.ScaleDown(scaleFactor);

    int[,] scaledDownGrid = InitialiseGrid(width, height, 0);

    int pixelForFactor = GetPixelsForFactor(scaleFactor);

    // Each target cell is computed only from its own block of the source, so the loop order does
    // not affect the result.
    for (int x = 0; x < width; x++)
    {
      for (int y = 0; y < height; y++)
      {
        SetGridValue(grid, scaledDownGrid, x, y, scaleFactor, pixelForFactor);
      }
    }

    return scaledDownGrid;
  }

  protected static int[,] ScaleDownInParallel(int[,] grid, int scaleFactor = ScaleFactor)
  {
    int widthOfGrid = grid.GetLength(0);
    int heightOfGrid = grid.GetLength(1);

    int width = widthOfGrid.ScaleDown(scaleFactor);
    int height = heightOfGrid.ScaleDown(scaleFactor);

    int[,] scaledDownGrid = InitialiseGrid(width, height, 0);

    int pixelForFactor = GetPixelsForFactor(scaleFactor);

    var generator = GeneratePermutations(width, height);

    // Iterations can run concurrently because each one writes a different target cell and only
    // reads the source array.
    Parallel.ForEach(generator, xy => SetGridValue(grid, scaledDownGrid, xy.x, xy.y, scaleFactor, pixelForFactor));

    return scaledDownGrid;
  }

  protected static void SetGridValue(int[,] grid, int[,] scaledDownGrid, int x, int y, int scaleFactor, int pixelForFactor)
  {
    // The target cell's block starts at the scaled-up source coordinate and covers pixelForFactor
    // cells in each direction.
    var pixelX = x.ScaleUp(scaleFactor);
    var pixelY = y.ScaleUp(scaleFactor);

    //Get downscale of this 2^2 grid eg. 8x8 grid.
    //At least one pixel of the 8x8 grid is open?
    scaledDownGrid[x, y] = GetDownScaleValueCheckSingleOccurance(grid, pixelX, pixelY, pixelForFactor, 1, 0);
  }

  /// <summary>
  /// Uses a majority rule instead of any-open: it returns 1 only when open cells outnumber blocked
  /// ones, so a tie such as 32 of 64 gives 0. Values other than 0 and 1 are ignored, and cells
  /// beyond the edges are skipped.
  /// </summary>
  protected static int GetDownScaleValueCountOccurances(int[,] grid, int xOffset, int yOffset, int size)
  {
    int countBlocked = 0;
    int countOpen = 0;

    int width = grid.GetLength(0);
    int height = grid.GetLength(1);

    for (int x = 0; x < size; x++)
    {
      for (int y = 0; y < size; y++)
      {
        int newX = x + xOffset;
        int newY = y + yOffset;

        if (newX >= width)
          continue;

        if (newY >= height)
          continue;

        int value = grid[newX, newY];

        switch (value)
        {
          case 0:
            countBlocked++;
            break;
          case 1:
            countOpen++;
            break;
        }
      }
    }

    return countOpen > countBlocked ? 1 : 0;
  }

  /// <summary>
  /// Returns valueToCheckFor at the first in-range cell equal to it, otherwise valueIfNoOccurance.
  /// With 1 and 0, an 8x8 block of 63 zeros and a single 1 gives 1, and a block lying completely
  /// past the edge gives 0.
  /// </summary>
  protected static int GetDownScaleValueCheckSingleOccurance(int[,] grid, int xOffset, int yOffset, int size, int valueToCheckFor, int valueIfNoOccurance)
  {
    int width = grid.GetLength(0);
    int height = grid.GetLength(1);

    for (int x = 0; x < size; x++)
    {
      for (int y = 0; y < size; y++)
      {
        int newX = x + xOffset;
        int newY = y + yOffset;

        // Partial blocks at the right or bottom edge look only at the cells that exist.
        if (newX >= width)
          continue;

        if (newY >= height)
          continue;

        int value = grid[newX, newY];

        if (valueToCheckFor == value)
          return valueToCheckFor;
      }
    }

    return valueIfNoOccurance;
  }

  #endregion

  #region Helpers

  /// <summary>
  /// Produces every (x, y) pair with x in [0, maxX) and y in [0, maxY), in x-major order. The list
  /// has maxX*maxY entries and is empty when either bound is zero or less.
  /// </summary>
  protected static List<(int x, int y)> GeneratePermutations(int maxX, int maxY)
  {
    List<(int x, int y)> gridPositions = new();

    for (int x = 0; x < maxX; x++)
    {
      for (int y = 0; y < maxY; y++)
      {
        gridPositions.Add((x, y));
      }
    }

    return gridPositions;
  }

  #endregion

  #region Helpers #2

  /// <summary>
  /// Chooses the exclusion rules by the element's runtime type; any other element gets an empty
  /// list, so its whole area ends up blocked.
  /// </summary>
  private static List<PositionAndDimension2D> GetExclusionsForFrameworkType(FrameworkElement item, PositionAndDimension2D itemSpace)
  {
    return item switch
    {
      MacroItem x => GetExclusionsForItemType(x, itemSpace),
      CustomVisuMacroItem x => GetExclusionsForItemType(x, itemSpace),
      DataKonfigItem x => GetExclusionsForItemType(x, itemSpace),
      _ => []
    };
  }

  /// <summary>
  /// Always returns two rectangles, one around all inputs and one around all outputs; a side
  /// without IO elements yields a zero-sized rectangle that marks nothing.
  /// </summary>
  private static List<PositionAndDimension2D> GetExclusionsForItemType(MacroItem item, PositionAndDimension2D itemSpace)
  {
    var exclusions = new List<PositionAndDimension2D>();

    var inputItems = item.GetInputs().OfType<IOElement>();
    var outputItems = item.GetOutputs().OfType<IOElement>();

    var inputExcl = GetExclusionForIOs(inputItems, item, itemSpace, IOElementType.Input);
    var outputExcl = GetExclusionForIOs(outputItems, item, itemSpace, IOElementType.Output);

    exclusions.Add(inputExcl);
    exclusions.Add(outputExcl);

    return exclusions;
  }

  private static List<PositionAndDimension2D> GetExclusionsForItemType(CustomVisuMacroItem item, PositionAndDimension2D itemSpace)
  {
    var exclusions = new List<PositionAndDimension2D>();
    //No Exclusions needed this time, custom visu macro item always occupies 1 grid cell (17x17) pixels
    return exclusions;
  }

  /// <summary>
  /// Each IO item that is present gets its own rectangle from the single-element overload, so the
  /// list holds zero, one or two entries.
  /// </summary>
  private static List<PositionAndDimension2D> GetExclusionsForItemType(DataKonfigItem item, PositionAndDimension2D itemSpace)
  {
    var exclusions = new List<PositionAndDimension2D>();

    //Until datakonfigitem is not overhauled, we use the derived result from input and ouput item :/
    var inputItem = item.InputItem;
    var outputItem = item.OutputItem;

    if (inputItem is not null)
    {
      var inputExcl = GetExclusionForIOs(inputItem, item, itemSpace);
      exclusions.Add(inputExcl);
    }

    if (outputItem is not null)
    {
      var outputExcl = GetExclusionForIOs(outputItem, item, itemSpace);
      exclusions.Add(outputExcl);
    }

    return exclusions;
  }

  /// <summary>
  /// Builds one rectangle around a column of IO elements, from their positions relative to the
  /// container item.
  /// </summary>
  private static PositionAndDimension2D GetExclusionForIOs(IEnumerable<IOElement> ioElements,
                                                           EditorWorkspaceItem ioContainer,
                                                           PositionAndDimension2D itemSpace,
                                                           IOElementType ioType)
  {

    // TranslatePoint of (0, 0) gives each IO's top-left corner in the container's coordinates, so
    // the resulting rectangle is item-local.
    var ioWithDistance = ioElements.Select(x => new { Item = x, Position = x.TranslatePoint(new Point(0, 0), ioContainer) });

    var oneWithSmallestY = ioWithDistance.MinBy(x => x.Position.Y);
    var oneWithBiggestY = ioWithDistance.MaxBy(x => x.Position.Y);

    // MinBy and MaxBy return null on an empty sequence, so a side without IOs gets EmptySpace.
    if (oneWithSmallestY is null)
      return EmptySpace;

    if (oneWithBiggestY is null)
      return EmptySpace;

    switch (ioType)
    {
      case IOElementType.Input:
        {
          //For the "left IOs", the y value is equal for all, we just need the x value from the one with the biggest IO Element (connection b) -
          //And the height of the IOElement with biggest y - cause we need the lower position from it
          var topLeftCoord = oneWithSmallestY.Position.ToCoordinate2D();
          var biggestYIO = oneWithBiggestY.Item;
          var dimBiggestY = biggestYIO.ToDimension(true);
          var posOfIOWithBiggestY = oneWithBiggestY.Position.ToCoordinate2D();

          //we save 5 pixels at top and bottom for the exclusion box - to create a gap, means the exclusion is always a bit bigger
          int top = int.Max(topLeftCoord.Y - 5, 0);
          // Left-side box: it starts at x 0 and reaches the right edge of the lowest IO, and runs
          // from top down to that IO's bottom plus 5. Example: the topmost IO at y 20 and the
          // lowest at (4, 60) sized 12x10 give top 15, width 16 and height 60 + 10 - 15 + 5 = 60,
          // covering rows 15–74.
          var positionApd = new PositionAndDimension2D(
            new Coordinate2D(0, top),
            new Dimension2D(dimBiggestY.X + posOfIOWithBiggestY.X,
                            posOfIOWithBiggestY.Y + dimBiggestY.Y - top + 5));

          return positionApd;
        }
      case IOElementType.Output:
        {

          var topLeftCoord = oneWithSmallestY.Position.ToCoordinate2D();
          var biggestYIO = oneWithBiggestY.Item;
          var dimBiggestY = biggestYIO.ToDimension(true);
          var posOfIOWithBiggestY = oneWithBiggestY.Position.ToCoordinate2D();

          //we save 5 pixels at top and bottom for the exclusion box - to create a gap, means the exclusion is always a bit bigger
          int top = int.Max(topLeftCoord.Y - 5, 0);
          // Right-side box: it starts at the topmost IO's x and runs to the item's right edge.
          // Example: an item 100 wide, the topmost IO at (88, 20) and the lowest at y 60 with
          // height 10 give position (88, 15) and size 12x60.
          return new PositionAndDimension2D(
            new Coordinate2D(topLeftCoord.X, top),
            new Dimension2D(
              itemSpace.Dimension.X - topLeftCoord.X,
              posOfIOWithBiggestY.Y + dimBiggestY.Y - top + 5));
        }
      default: return EmptySpace;
    }
  }

  /// <summary>
  /// Each access creates a new zero-sized rectangle; zero width and height mean MarkItemBlocked's
  /// loops write nothing.
  /// </summary>
  private static PositionAndDimension2D EmptySpace => new(new Coordinate2D(0, 0), new Dimension2D(0, 0));

  /// <summary>
  /// Per-element variant with no 5-pixel margin: the box has the IO's own height and extends to the
  /// item's left or right edge, depending on the IO type.
  /// </summary>
  private static PositionAndDimension2D GetExclusionForIOs(IOElement ioElement, EditorWorkspaceItem ioContainer, PositionAndDimension2D itemSpace)
  {
    IOElementType type = ioElement.IOElementType;

    var pos = ioElement.TranslatePoint(new Point(0, 0), ioContainer).ToCoordinate2D();
    var dim = ioElement.ToDimension(false);

    switch (type)
    {
      case IOElementType.Input:
        var boundsLeft = new PositionAndDimension2D(
          new Coordinate2D(0, pos.Y),
          new Dimension2D(pos.X + dim.X, dim.Y));

        return boundsLeft;
      case IOElementType.Output:
        var boundsRight = new PositionAndDimension2D(
          new Coordinate2D(pos.X, pos.Y),
          new Dimension2D(itemSpace.Dimension.X - pos.X, dim.Y));

        return boundsRight;
    }

    // Any other IO type gets just its own bounds.
    return new PositionAndDimension2D(pos, dim);
  }

  #endregion

  #endregion
}
