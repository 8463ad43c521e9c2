/*
 * Creates flyout menu view models on demand, each with a service requested from the injected
 * service factory at that moment, while the window host service and messenger held by this factory
 * are passed to every view model it builds.
 */
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;
using CommunityToolkit.Mvvm.Messaging;

namespace PelroVan.WPF.MacroEditorV2.ViewModels;
public class EditorItemFlyoutMenuViewModelFactory : IEditorItemFlyoutMenuViewModelFactory
{
    private readonly IEditorItemFlyoutViewModelManagerServiceFactory _ServiceFactory;
    private readonly IEditorWindowHostService _WindowHostService;
    private readonly IMessenger _Messenger;

    public EditorItemFlyoutMenuViewModelFactory(IEditorItemFlyoutViewModelManagerServiceFactory  serviceFactory,
                                                IEditorWindowHostService windowHostService,
                                                IMessenger messenger)
    {
        _ServiceFactory = serviceFactory;
        _WindowHostService = windowHostService;
        _Messenger = messenger;
    }

    public IEditorItemFlyoutMenuViewModel CreateViewModel()
    {
        // GetService is called once per CreateViewModel call, so each view model receives whatever
        // instance the service factory returns for that call.
        var service = _ServiceFactory.GetService();
        var viewModel = new EditorItemFlyoutMenuViewModel(service, _WindowHostService, _Messenger);
        return viewModel;
    }
}
