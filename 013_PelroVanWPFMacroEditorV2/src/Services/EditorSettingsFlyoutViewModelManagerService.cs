/*
 * Gives the settings flyout menu one fixed view model for each flyout kind. The three view models
 * are injected once, and GetFlyoutByType returns the same instance for a given type on every call.
 */
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.Services
{
    public class EditorSettingsFlyoutViewModelManagerService : IEditorSettingsFlyoutViewModelManagerService
    {
        public EditorSettingsFlyoutViewModelManagerService(PagePropertiesFlyoutViewModel pagePropertiesViewModel, SearchFlyoutViewModel searchViewModel, EmptyFlyoutViewModel emptyFlyoutViewModel)
        {
            PagePropertiesViewModel = pagePropertiesViewModel;
            SearchViewModel = searchViewModel;
            EmptyViewModel = emptyFlyoutViewModel;
        }

        public IFlyoutViewModel PagePropertiesViewModel { get; }
        public IFlyoutViewModel SearchViewModel { get; }
        public IFlyoutViewModel EmptyViewModel { get; }

        public IFlyoutViewModel GetFlyoutByType(EditorSettingsFlyoutMenuType flyoutMenuType)
        {
            // Page properties and search map to their own view models. Any other value of the enum
            // falls back to the empty flyout.
            return flyoutMenuType switch
            {
                EditorSettingsFlyoutMenuType.PageProperties => PagePropertiesViewModel,
                EditorSettingsFlyoutMenuType.Search => SearchViewModel,
                _ => EmptyViewModel
            };
        }
    }
}
