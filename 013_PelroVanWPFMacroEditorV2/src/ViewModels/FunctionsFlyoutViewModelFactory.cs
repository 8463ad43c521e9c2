/*
 * Hands out a new functions flyout view model on each call. Every instance is built on the same
 * cache service and messenger that this factory received at construction.
 */
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public class FunctionsFlyoutViewModelFactory : IFunctionsFlyoutViewModelFactory
    {
        private readonly IMacroEditorCacheService _MacroEditorCacheService;
        private readonly IMessenger _Messenger;

        public FunctionsFlyoutViewModelFactory(IMacroEditorCacheService macroEditorCacheService, IMessenger messenger)
        {
            _MacroEditorCacheService = macroEditorCacheService;
            _Messenger = messenger;
        }

        public FunctionsFlyoutViewModel CreateViewModel()
        {
            return new FunctionsFlyoutViewModel(_MacroEditorCacheService, _Messenger);
        }
    }
}
