namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    /// <summary>
    /// Base interface for all editor items (workspace items and IO elements)
    /// </summary>
    public interface IEditorItem
    {
        /// <summary>
        /// The ID is settable, so it is not guaranteed to stay the same over an item's lifetime.
        /// </summary>
        string ID { get; set; }
    }
}
