/*
 * Creates main menu view models that share one cache, one profile, one profile information service
 * and one messenger. Each call returns a separate instance that computes its own access level when
 * constructed.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public class MacroEditorMainMenuViewModelFactory : IMacroEditorMainMenuViewModelFactory
    {
        private readonly clsCacheBase _Cache;
        private readonly clsUserProfile _Profile;
        private readonly IProfileInformationService _ProfileInformationService;
        private readonly IMessenger _Messenger;

        public MacroEditorMainMenuViewModelFactory(clsCacheBase cache, clsUserProfile profile,
            IProfileInformationService profileInformationService, IMessenger messenger)
        {
            _Cache = cache;
            _Profile = profile;
            _ProfileInformationService = profileInformationService;
            _Messenger = messenger;
        }

        public IMacroEditorMainMenuViewModel CreateViewModel()
        {
            return new MacroEditorMainMenuViewModel(_Cache, _Profile, _ProfileInformationService, _Messenger);
        }
    }
}
