using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    /// <summary>
    /// Denotes an <see cref="IEditorItem"/> to contain a <see cref="DataItemBase"/>.
    /// </summary>
    public interface IDataItem
    {
        /// <summary>
        /// Retrieves the underlying data-item as a <see cref="DataItemBase"/>
        /// </summary>
        DataItemBase BaseData { get; }
    }

    /// <summary>
    /// Denotes an <see cref="IEditorItem"/> to contain a specific type of <see cref="DataItemBase"/>.
    /// </summary>
    public interface IDataItem<out T> : IDataItem where T : DataItemBase
    {
        /// <summary>
        /// Retrieves the underlying data-item as a specific <see cref="DataItemBase"/> type.
        /// </summary>
        T Data { get; }
    }
}
