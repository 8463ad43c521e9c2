/*
 * Factory whose CreateViewModel returns a settings flyout menu view model.
 */
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface ISettingsFlyoutMenuViewModelFactory
    {
        ISettingsFlyoutMenuViewModel CreateViewModel();
    }
}
