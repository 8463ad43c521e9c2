/*
 * Main menu view model: at construction it records whether the given user profile is an
 * administrator in HasFullAccess. It sends navigation-flyout requests to a workspace manager that
 * is supplied later through RegisterWorkspaceManager.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public partial class MacroEditorMainMenuViewModel : ObservableRecipient, IMacroEditorMainMenuViewModel
    {
        private IEditorWorkspaceManager? _Manager;
        private readonly clsCacheBase? _Cache;
        private readonly clsUserProfile? _Profile;
        private readonly IProfileInformationService _ProfileInformationService;

        [ObservableProperty] private bool _IsSideMenuOpen;
        [ObservableProperty] private bool _HasFullAccess;


        public MacroEditorMainMenuViewModel(clsCacheBase cache, clsUserProfile profile,
            IProfileInformationService profileInformationService, IMessenger messenger) : base(messenger)
        {
            // Activates this ObservableRecipient on the injected messenger as soon as it is built.
            IsActive = true;

            _Cache = cache;
            _Profile = profile;
            _ProfileInformationService = profileInformationService;

            // Access is computed only here, once; a later change to the profile does not update
            // HasFullAccess.
            SetAccessLevel();
        }


        public void RegisterWorkspaceManager(IEditorWorkspaceManager manager)
        {
            _Manager = manager;
        }


        /// <summary>
        /// The generated command does nothing until RegisterWorkspaceManager has been called,
        /// because _Manager starts as null.
        /// </summary>
        [RelayCommand]
        private void OpenNavigationFlyout(EditorItemFlyoutMenuType choice)
        {
            _Manager?.OpenItemSelectionFlyout(choice);
        }

        private void SetAccessLevel()
        {
            // If the cache or the profile is null, HasFullAccess keeps its default of false. The
            // cache is only checked here and is not otherwise read.
            if (_Cache is null || _Profile is null) return;

            HasFullAccess = _ProfileInformationService.IsAdministratorUserProfile(_Profile);
        }
    }
}
