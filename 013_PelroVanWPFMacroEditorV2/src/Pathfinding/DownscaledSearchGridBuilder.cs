/*
 * Builds a search grid at reduced resolution. The pixel size is shrunk by the shared scale-down
 * rule (shift by 3, so one cell per 8 pixels, rounded up), and the base InitialiseGrid is called
 * with the value 1. Each child region is then passed to MarkItemBlocked on that same array before
 * it is wrapped in a SearchGrid, and both phases are timed to Trace.
 */
using System.Collections.Generic;
using System.Diagnostics;

namespace PelroVan.WPF.MacroEditorV2.Pathfinding
{
    public class DownscaledSearchGridBuilder : SearchGridBuilder
    {
        internal override SearchGrid BuildSearchGrid(Dimension2D gridDimensions, List<PositionAndDimensionWithExclusions2D> childElements)
        {
            Stopwatch sw = new Stopwatch();
            sw.Start();

            int[,] grid = GenerateScaledDownGrid(gridDimensions);

            sw.Stop();

            Trace.TraceInformation($"Initialising the grid took {sw.ElapsedMilliseconds} ms");

            sw.Restart();
            foreach (PositionAndDimensionWithExclusions2D child in childElements)
            {
                MarkItemBlocked(grid, child, true);
            }

            sw.Stop();

            Trace.TraceInformation($"Marking {childElements.Count} items blocked took {sw.ElapsedMilliseconds} ms");


            return new SearchGrid(grid);
        }

        internal static int[,] GenerateScaledDownGrid(Dimension2D gridDimensions)
        {
            // Sizes round up to whole cells: 800 by 601 pixels gives 100 by 76, since 601 >> 3 is
            // 75 with remainder 1.
            Dimension2D scaledDownVersion = gridDimensions.ToScaledDownDimension();

            int columns = scaledDownVersion.X;
            int rows    = scaledDownVersion.Y;

            int[,] grid = InitialiseGrid(columns, rows, 1);

            return grid;
        }
    }
}
