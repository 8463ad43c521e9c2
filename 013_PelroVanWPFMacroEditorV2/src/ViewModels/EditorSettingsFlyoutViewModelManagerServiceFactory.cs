/*
 * Creates settings-flyout manager services around one page properties flyout, one search flyout
 * and one empty flyout. Each call to GetService returns a new service, but all of them wrap the
 * same three view model instances, so their state is shared.
 */
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public class EditorSettingsFlyoutViewModelManagerServiceFactory : IEditorSettingsFlyoutViewModelManagerServiceFactory
    {
        private readonly PagePropertiesFlyoutViewModel _PagePropertiesFlyoutViewModel;
        private readonly SearchFlyoutViewModel _SearchFlyoutViewModel;
        private readonly EmptyFlyoutViewModel _EmptyFlyoutViewModel;

        public EditorSettingsFlyoutViewModelManagerServiceFactory(PagePropertiesFlyoutViewModel pagePropertiesFlyoutViewModel,
            SearchFlyoutViewModel searchFlyoutViewModel,
            EmptyFlyoutViewModel emptyFlyoutViewModel)
        {
            _PagePropertiesFlyoutViewModel = pagePropertiesFlyoutViewModel;
            _SearchFlyoutViewModel = searchFlyoutViewModel;
            _EmptyFlyoutViewModel = emptyFlyoutViewModel;
        }

        public IEditorSettingsFlyoutViewModelManagerService GetService()
        {
            // No flyout is created here; only the wrapping service is new.
            return new EditorSettingsFlyoutViewModelManagerService(_PagePropertiesFlyoutViewModel, _SearchFlyoutViewModel, _EmptyFlyoutViewModel);
        }
    }
}
