/*
 * Creates variables flyout view models. Every instance shares the same cache, user profile, cache
 * service, search status service, data configuration visibility service and messenger.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public class VariablesFlyoutViewModelFactory : IVariablesFlyoutViewModelFactory
    {
        private readonly clsCacheBase _Cache;
        private readonly clsUserProfile _Profile;
        private readonly IMacroEditorCacheService _MacroEditorCacheService;
        private readonly IEditorSearchStatusService _SearchService;
        private readonly IDataKonfigVisibilityService _DataKonfigVisibilityService;
        private readonly IMessenger _Messenger;

        public VariablesFlyoutViewModelFactory(clsCacheBase cache, clsUserProfile profile, IMacroEditorCacheService macroEditorCacheService,
            IEditorSearchStatusService searchService, IDataKonfigVisibilityService dataKonfigVisibilityService, IMessenger messenger)
        {
            _Cache = cache;
            _Profile = profile;
            _MacroEditorCacheService = macroEditorCacheService;
            _SearchService = searchService;
            _DataKonfigVisibilityService = dataKonfigVisibilityService;
            _Messenger = messenger;
        }

        public VariablesFlyoutViewModel CreateViewModel()
        {
            // The argument order must follow the VariablesFlyoutViewModel constructor, with cache
            // and profile first and the messenger last.
            return new VariablesFlyoutViewModel(_Cache, _Profile, _MacroEditorCacheService, _SearchService, _DataKonfigVisibilityService, _Messenger);
        }
    }
}
