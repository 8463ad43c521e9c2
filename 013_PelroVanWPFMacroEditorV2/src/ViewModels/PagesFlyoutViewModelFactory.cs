/*
 * Builds pages flyout view models from six dependencies that are captured once at construction.
 * Each CreateViewModel call returns a new instance. Every instance shares the same cache, search
 * status, window host, page service, messenger and instance settings objects.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.MacroEditor.Interfaces.Services;
using SiMon_Common.Models;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public class PagesFlyoutViewModelFactory : IPagesFlyoutViewModelFactory
    {
        private readonly IMacroEditorCacheService _MacroEditorCacheService;
        private readonly IEditorSearchStatusService _SearchService;
        private readonly IEditorWindowHostService _EditorWindowHostService;
        private readonly IPageService _PageService;
        private readonly IMessenger _Messenger;
        private readonly InstanceSettings _InstanceSettings;

        public PagesFlyoutViewModelFactory(IMacroEditorCacheService macroEditorCacheService, IEditorSearchStatusService searchService,
            IEditorWindowHostService editorWindowHostService, IPageService pageService, IMessenger messenger, InstanceSettings instanceSettings)
        {
            _MacroEditorCacheService = macroEditorCacheService;
            _SearchService = searchService;
            _EditorWindowHostService = editorWindowHostService;
            _PageService = pageService;
            _Messenger = messenger;
            _InstanceSettings = instanceSettings;
        }

        public PagesFlyoutViewModel CreateViewModel()
        {
            // The constructor takes the search status service second and the window host service
            // third; positional arguments must keep that order because both are service
            // interfaces.
            return new PagesFlyoutViewModel(_MacroEditorCacheService, _SearchService, _EditorWindowHostService, _PageService, _Messenger, _InstanceSettings);
        }
    }
}
