/*
 * Holds the cell array from a grid builder, keeping the same reference.
 */
namespace PelroVan.WPF.MacroEditorV2.Pathfinding
{
    public class SearchGrid
    {
        public int[,] Data { get; }

        public SearchGrid(int[,] data)
        {
            Data = data;
        }
    }
}
