/*
 * Options for a path search: which algorithm runs and whether the path is compressed. Default
 * builds a new instance on each access.
 */
namespace PelroVan.WPF.MacroEditorV2.Pathfinding;
public class PathFindingSettings
{
    public static PathFindingSettings Default => new() { Algorithm = PathFindingAlgorithm.AStar8D, CompressPath = true };
    public bool CompressPath { get; set; } = true;
    public PathFindingAlgorithm Algorithm { get; set; } = PathFindingAlgorithm.AStar8D;
}
