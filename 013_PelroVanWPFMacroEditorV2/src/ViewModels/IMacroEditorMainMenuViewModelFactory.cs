/*
 * Factory whose CreateViewModel returns the main menu view model.
 */
namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IMacroEditorMainMenuViewModelFactory
    {
        IMacroEditorMainMenuViewModel CreateViewModel();
    }
}
