/*
 * Factory whose CreateViewModel returns an item flyout menu view model.
 */
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IEditorItemFlyoutMenuViewModelFactory
    {
        IEditorItemFlyoutMenuViewModel CreateViewModel();
    }
}
