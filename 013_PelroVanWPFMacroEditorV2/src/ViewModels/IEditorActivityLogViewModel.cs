/*
 * Read-only access to the editor's activities as a collection view.
 */
using System.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IEditorActivityLogViewModel
    {
        ICollectionView Activities { get; }
    }
}
