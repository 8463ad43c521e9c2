/*
 * Factory whose GetService returns the item flyout view model manager service.
 */
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IEditorItemFlyoutViewModelManagerServiceFactory
    {
        IEditorItemFlyoutViewModelManagerService GetService();
    }
}
