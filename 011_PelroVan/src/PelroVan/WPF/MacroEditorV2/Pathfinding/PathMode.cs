/*
 * Connection line mode: straight lines or one of two A* pathfinding variants.
 */
namespace PelroVan.WPF.MacroEditorV2.Pathfinding
{
    public enum PathMode : int
    {
        StraightLines = 0,
        PathFinding_AStar8D = 1,
        PathFinding_AStar4D = 2
    }
}
