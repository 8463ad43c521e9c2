using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public interface IEditorSettingsFlyoutViewModelManagerService
    {
        /// <summary>
        /// The view model which handles updating the <see cref="PelroVan.WPF.MacroEditorV2.Models.EditorPage"/>, for a given <see cref="PelroVan.WPF.MacroEditorV2.Controls.Workspace.IPage"/>.
        /// </summary>
        IFlyoutViewModel PagePropertiesViewModel { get; }

        /// <summary>
        /// The view model which handles the *search* functionality inside of the current editor workspace.
        /// </summary>
        IFlyoutViewModel SearchViewModel { get; }

        /// <summary>
        /// The view model which is used when there is no settings flyout.
        /// </summary>
        IFlyoutViewModel EmptyViewModel { get; }

        /// <summary>
        /// Maps a settings menu type to its view model; EmptyViewModel is used when there is no
        /// settings panel.
        /// </summary>
        IFlyoutViewModel GetFlyoutByType(EditorSettingsFlyoutMenuType flyoutMenuType);
    }
}
