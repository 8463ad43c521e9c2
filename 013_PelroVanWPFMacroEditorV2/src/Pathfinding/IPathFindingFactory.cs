/*
 * Contract that runs a path search for the given parameters with the chosen algorithm.
 */
namespace PelroVan.WPF.MacroEditorV2.Pathfinding
{
    public interface IPathFindingFactory
    {
        SearchResult Search(PathFindingParameter parameter,
            PathFindingAlgorithm algorithm);
    }
}
