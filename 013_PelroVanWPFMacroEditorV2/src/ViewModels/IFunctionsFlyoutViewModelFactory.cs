/*
 * Factory that returns the concrete FunctionsFlyoutViewModel rather than an interface.
 */
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IFunctionsFlyoutViewModelFactory
    {
        FunctionsFlyoutViewModel CreateViewModel();
    }
}
