namespace PelroVan.WPF.MacroEditorV2.Pathfinding
{
    /// <summary>
    /// This class represents the underlying algorithm for the shortest path connections between <see cref="Node"/>s.
    /// </summary>
    public interface IPathFindingAlgorithm
    {
        /// <summary>
        /// Runs one search using the parameters given when the algorithm was created.
        /// </summary>
        SearchResult Search();
    }
}
