/*
 * Builds a fresh item-flyout manager service each time GetService is called, handing it the
 * editor's item flyouts. The pages flyout is the only one obtained through a factory, so each
 * service gets its own pages flyout. The unlisted pages, variables, functions, annotations,
 * activity information and empty flyouts are single injected instances. Every service this factory
 * creates shares those six objects and any state they hold.
 */
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public class EditorItemFlyoutViewModelManagerServiceFactory : IEditorItemFlyoutViewModelManagerServiceFactory
    {
        private readonly IPagesFlyoutViewModelFactory _PagesFlyoutViewModelFactory;
        private readonly VariablesFlyoutViewModel _VariablesFlyoutViewModel;
        private readonly FunctionsFlyoutViewModel _FunctionsFlyoutViewModel;
        private readonly UnlistedPagesFlyoutViewModel _UnlistedPagesFlyoutViewModel;
        private readonly AnnotationsFlyoutViewModel _AnnotationsFlyoutViewModel;
        private readonly ActivityInformationFlyoutViewModel _ActivityInformationFlyoutViewModel;
        private readonly EmptyFlyoutViewModel _EmptyFlyoutViewModel;

        public EditorItemFlyoutViewModelManagerServiceFactory(IPagesFlyoutViewModelFactory pagesFlyoutViewModelFactory,
            VariablesFlyoutViewModel variablesFlyoutViewModel,
            FunctionsFlyoutViewModel functionsFlyoutViewModel,
            UnlistedPagesFlyoutViewModel unlistedPagesFlyoutViewModel,
            AnnotationsFlyoutViewModel annotationsFlyoutViewModel,
            ActivityInformationFlyoutViewModel activityInformationFlyoutViewModel,
            EmptyFlyoutViewModel emptyFlyoutViewModel)
        {
            _PagesFlyoutViewModelFactory = pagesFlyoutViewModelFactory;
            _VariablesFlyoutViewModel = variablesFlyoutViewModel;
            _FunctionsFlyoutViewModel = functionsFlyoutViewModel;
            _UnlistedPagesFlyoutViewModel = unlistedPagesFlyoutViewModel;
            _AnnotationsFlyoutViewModel = annotationsFlyoutViewModel;
            _ActivityInformationFlyoutViewModel = activityInformationFlyoutViewModel;
            _EmptyFlyoutViewModel = emptyFlyoutViewModel;
        }

        public IEditorItemFlyoutViewModelManagerService GetService()
        {
            // A new pages flyout is requested on every call, so pages-flyout state is not carried
            // from one service to the next.
            var pagesFlyout = _PagesFlyoutViewModelFactory.CreateViewModel();
            // The service constructor takes unlisted pages second and variables third, which is
            // not the order of this class's fields; keep these positions matched to that
            // constructor when adding a flyout.
            return new EditorItemFlyoutViewModelManagerService(pagesFlyout, _UnlistedPagesFlyoutViewModel, _VariablesFlyoutViewModel,
                _FunctionsFlyoutViewModel, _AnnotationsFlyoutViewModel, _ActivityInformationFlyoutViewModel, _EmptyFlyoutViewModel);
        }
    }
}
