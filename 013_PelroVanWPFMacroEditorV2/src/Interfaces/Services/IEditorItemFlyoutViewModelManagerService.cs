using System.Collections.Generic;

using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public interface IEditorItemFlyoutViewModelManagerService
    {
        /// <summary>
        /// The view model which is used when the current workspace is empty and does not require to open the side menu.
        /// </summary>
        IFlyoutViewModel EmptyViewModel { get; }

        /// <summary>
        /// The view model which handles the list of pages.
        /// </summary>
        IFlyoutViewModel PagesViewModel { get; }

        /// <summary>
        /// The view model which handles the list of hidden pages.
        /// </summary>
        IFlyoutViewModel UnlistedPagesViewModel { get; }

        /// <summary>
        /// The view model which handles the list of variables.
        /// </summary>
        IFlyoutViewModel VariablesViewModel { get; }

        /// <summary>
        /// The view model which handles the list of functions. This view model is used both for Datakonfigs and <see cref="SiMon_Classes.clsMacroVorlage"/>s.
        /// </summary>
        IFlyoutViewModel FunctionsViewModel { get; }

        /// <summary>
        /// The view model which handles the list of annotations.
        /// </summary>
        IFlyoutViewModel AnnotationsViewModel { get; }

        /// <summary>
        /// The view model which contains meta infomation about the current workspace.
        /// </summary>
        IFlyoutViewModel ActivityInformationViewModel { get; }

        /// <summary>
        /// Returns every panel view model this service manages.
        /// </summary>
        IEnumerable<IFlyoutViewModel> GetAll();

        /// <summary>
        /// Maps a panel menu type to its view model.
        /// </summary>
        IFlyoutViewModel GetFlyoutByType(EditorItemFlyoutMenuType flyoutMenuType);
    }
}
