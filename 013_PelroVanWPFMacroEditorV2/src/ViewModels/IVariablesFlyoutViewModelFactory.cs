using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    /// <summary>
    /// Factory that returns the concrete VariablesFlyoutViewModel.
    /// </summary>
    public interface IVariablesFlyoutViewModelFactory
    {
        VariablesFlyoutViewModel CreateViewModel();
    }
}
