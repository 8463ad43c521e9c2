/*
 * Factory that returns the concrete PagesFlyoutViewModel.
 */
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IPagesFlyoutViewModelFactory
    {
        PagesFlyoutViewModel CreateViewModel();
    }
}
