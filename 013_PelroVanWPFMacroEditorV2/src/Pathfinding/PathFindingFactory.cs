/*
 * Maps a PathFindingAlgorithm value to a new algorithm instance built from the parameter and runs
 * its search. An unmapped value becomes an error result instead of an exception.
 */
using SiMon_Common;
using SiMon_Common.ReturnValues;
namespace PelroVan.WPF.MacroEditorV2.Pathfinding;
public class PathFindingFactory : IPathFindingFactory
{
    public SearchResult Search(PathFindingParameter parameter, PathFindingAlgorithm algorithm)
    {
        var implementation = GetImplementation(parameter, algorithm);
        if (implementation == null)
            return new ErrorData($"No implementation for {algorithm}").AsError();
        return implementation.Search();
    }

    private static IPathFindingAlgorithm? GetImplementation(PathFindingParameter parameter, PathFindingAlgorithm algorithm)
    {
        // Each call creates a fresh instance, so no search state carries over between calls.
        return algorithm switch
        {
            PathFindingAlgorithm.AStar8D => new AStar8D(parameter),
            PathFindingAlgorithm.AStar4D => new AStar4D(parameter),
            _ => null
        };
    }
}
