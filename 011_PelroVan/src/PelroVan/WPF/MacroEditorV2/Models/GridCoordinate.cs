/*
 * Immutable snapped grid position: integer X and Y plus the raster size used for snapping.
 */
namespace PelroVan.WPF.MacroEditorV2.Models
{
    /// <summary>
    /// Type that describes snapped grid coordinates
    /// </summary>
    public struct GridCoordinate
    {
        public GridCoordinate(int xCoordinate, int yCoordinate, int rasterSize)
        {
            XCoordinate = xCoordinate;
            YCoordinate = yCoordinate;
            RasterSize = rasterSize;
        }

        public int XCoordinate { get; }
        public int YCoordinate { get; }
        public int RasterSize { get; }

        /// <summary>
        /// default(GridCoordinate) has a RasterSize of 0, unlike Origin, which uses 25.
        /// </summary>
        public static GridCoordinate Origin { get; } = new GridCoordinate(0, 0, 25);
    }
}
