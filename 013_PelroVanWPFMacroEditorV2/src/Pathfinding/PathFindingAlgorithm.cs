namespace PelroVan.WPF.MacroEditorV2.Pathfinding
{
    /// <summary>
    /// AStar8D allows diagonal steps; AStar4D moves only horizontally and vertically.
    /// </summary>
    public enum PathFindingAlgorithm
    {
        AStar8D, // octagonal search pattern
        AStar4D // cruciform search pattern
    }
}
