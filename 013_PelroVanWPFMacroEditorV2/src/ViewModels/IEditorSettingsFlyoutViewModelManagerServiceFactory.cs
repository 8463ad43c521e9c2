/*
 * Factory whose GetService returns the settings flyout view model manager service.
 */
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IEditorSettingsFlyoutViewModelManagerServiceFactory
    {
        IEditorSettingsFlyoutViewModelManagerService GetService();
    }
}
