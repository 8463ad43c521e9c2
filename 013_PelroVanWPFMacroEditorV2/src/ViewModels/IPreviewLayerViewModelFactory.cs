/*
 * Factory whose CreateViewModel returns a preview layer view model.
 */
namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IPreviewLayerViewModelFactory
    {
        IPreviewLayerViewModel CreateViewModel();
    }
}
