/*
 * Produces preview layer view models. Each one is new and is built on the shared item creation
 * service, workspace service and messenger.
 */
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Services;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public class PreviewLayerViewModelFactory : IPreviewLayerViewModelFactory
    {
        private readonly IEditorItemCreationService _EditorItemCreationService;
        private readonly IEditorWorkspaceService _EditorWorkspaceService;
        private readonly IMessenger _Messenger;

        public PreviewLayerViewModelFactory(IEditorItemCreationService editorItemCreationService, IEditorWorkspaceService editorWorkspaceService,
            IMessenger messenger)
        {
            _EditorItemCreationService = editorItemCreationService;
            _EditorWorkspaceService = editorWorkspaceService;
            _Messenger = messenger;
        }

        public IPreviewLayerViewModel CreateViewModel()
        {
            // The concrete PreviewLayerViewModel is returned as IPreviewLayerViewModel, so callers
            // see only the interface.
            return new PreviewLayerViewModel(_EditorItemCreationService, _EditorWorkspaceService, _Messenger);
        }
    }
}
