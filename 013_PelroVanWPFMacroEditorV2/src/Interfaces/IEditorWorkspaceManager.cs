/*
 * Contract for the object that holds the current editor workspace together with its flyout,
 * preview and main menu view models, and that receives WorkspaceIsBusyMessage through the
 * messenger. ActivateWorkspace pairs a page wrapper with a workspace and runs asynchronously.
 * WorkspaceChanged hands listeners an IEditorWorkspace.
 */
using System;
using System.Threading.Tasks;
using System.Windows;

using CommunityToolkit.Mvvm.Messaging;

using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    public interface IEditorWorkspaceManager : IRecipient<WorkspaceIsBusyMessage>
    {
        public IEditorWorkspace CurrentWorkspace { get; set; }

        event EventHandler<IEditorWorkspace> WorkspaceChanged;

        Thickness FlyoutMargin { get; set; }

        IPreviewLayerViewModel PreviewLayerViewModel { get; }

        IEditorItemFlyoutMenuViewModel EditorItemFlyoutMenuViewModel { get; }
        ISettingsFlyoutMenuViewModel SettingsFlyoutMenuViewModel { get; }

        IMacroEditorMainMenuViewModel MainMenuViewModel { get; }

        Task ActivateWorkspace(EditorPageWrapper pageWrapper, IEditorWorkspace workspace);

        /// <summary>
        /// One overload opens the item selection flyout for a workspace item and the other for a
        /// menu type; CloseFlyouts closes the flyouts again.
        /// </summary>
        void OpenItemSelectionFlyout(IEditorWorkspaceItem item);
        void OpenItemSelectionFlyout(EditorItemFlyoutMenuType menuType);

        void CloseFlyouts();
    }
}
