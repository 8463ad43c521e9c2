/*
 * Creates settings flyout menu view models. Each one gets a manager service of its own, requested
 * from the injected settings manager factory.
 */
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public class SettingsFlyoutMenuViewModelFactory : ISettingsFlyoutMenuViewModelFactory
    {
        private readonly IEditorSettingsFlyoutViewModelManagerServiceFactory _ServiceFactory;
        private readonly IMessenger _Messenger;

        public SettingsFlyoutMenuViewModelFactory(IEditorSettingsFlyoutViewModelManagerServiceFactory serviceFactory, IMessenger messenger)
        {
            _ServiceFactory = serviceFactory;
            _Messenger = messenger;
        }

        public ISettingsFlyoutMenuViewModel CreateViewModel()
        {
            // A new manager service is requested per view model, so no two settings menus share a
            // service object.
            var flyoutService = _ServiceFactory.GetService();
            return new SettingsFlyoutViewModel(flyoutService, _Messenger);
        }
    }
}
