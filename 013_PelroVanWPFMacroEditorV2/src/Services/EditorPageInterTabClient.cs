/*
 * Supplies the Dragablz tear-out behaviour for editor page tabs. When a tab is dragged out,
 * GetNewHost builds a MacroPageTabContainerWindow whose view model gets preview, flyout and
 * main-menu view models from the factories, plus the injected page service, workspace service and
 * messenger. The client keeps a list of the windows it creates. When Dragablz reports that a
 * window's last tab is gone, that window is dropped from the list and Dragablz is told to close
 * it.
 */
using Dragablz;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using System.Diagnostics;
using System.Windows;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Windows;

namespace PelroVan.WPF.MacroEditorV2.Services
{
    public class EditorPageInterTabClient : IInterTabClient
    {
        private readonly IActivePagesService _ActivePagesService;
        private readonly IEditorWorkspaceService _EditorWorkspaceService;
        private readonly IPreviewLayerViewModelFactory _PreviewLayerViewModelFactory;
        private readonly IEditorItemFlyoutMenuViewModelFactory _EditorItemFlyoutMenuViewModelFactory;
        private readonly ISettingsFlyoutMenuViewModelFactory _SettingsFlyoutMenuViewModelFactory;
        private readonly IMacroEditorMainMenuViewModelFactory _MainMenuViewModelFactory;
        private readonly IMessenger _Messenger;
        /// <summary>
        /// Holds a reference to each container window made by GetNewHost until TabEmptiedHandler
        /// removes it.
        /// </summary>
        private readonly List<MacroPageTabContainerWindow> _OpenTabWindows = new();

        public EditorPageInterTabClient(IActivePagesService activePagesService, IEditorWorkspaceService editorWorkspaceService, IPreviewLayerViewModelFactory previewLayerViewModelFactory, IEditorItemFlyoutMenuViewModelFactory editorItemFlyoutMenuViewModelFactory, ISettingsFlyoutMenuViewModelFactory settingsFlyoutMenuViewModelFactory, IMacroEditorMainMenuViewModelFactory mainMenuViewModelFactory, IMessenger messenger)
        {
            _ActivePagesService = activePagesService;
            _EditorWorkspaceService = editorWorkspaceService;
            _PreviewLayerViewModelFactory = previewLayerViewModelFactory;
            _EditorItemFlyoutMenuViewModelFactory = editorItemFlyoutMenuViewModelFactory;
            _SettingsFlyoutMenuViewModelFactory = settingsFlyoutMenuViewModelFactory;
            _MainMenuViewModelFactory = mainMenuViewModelFactory;
            _Messenger = messenger;
        }

        public INewTabHost<System.Windows.Window> GetNewHost(IInterTabClient interTabClient, object partition, TabablzControl source)
        {
            var containerWindow = new MacroPageTabContainerWindow();

            // These four view models are requested from their factories once for each new window.
            var previewLayerViewModel = _PreviewLayerViewModelFactory.CreateViewModel();
            var settingsFlyoutMenuViewModel = _SettingsFlyoutMenuViewModelFactory.CreateViewModel();
            var editorItemFlyoutMenuViewModel = _EditorItemFlyoutMenuViewModelFactory.CreateViewModel();
            var mainMenuViewModel = _MainMenuViewModelFactory.CreateViewModel();

            // The interTabClient that Dragablz passed in is forwarded, along with the shared
            // services and messenger.
            var viewModel = new MacroPageTabContainerViewModel(
                  _ActivePagesService,
                  interTabClient,
                  _EditorWorkspaceService,
                  previewLayerViewModel,
                  editorItemFlyoutMenuViewModel,
                  settingsFlyoutMenuViewModel,
                  mainMenuViewModel,
                  _Messenger);

            containerWindow.DataContext = viewModel;
            _OpenTabWindows.Add(containerWindow);

            // Dragablz places the dragged tab into PagesTabablzControl of the returned window.
            return new NewTabHost<Window>(containerWindow, containerWindow.PagesTabablzControl);
        }

        public TabEmptiedResponse TabEmptiedHandler(TabablzControl tabControl, Window window)
        {
            Trace.TraceInformation("Tab window closed, because no tabs were left");

            // Only container windows are tracked. Any other window is still closed by the response
            // below but has no entry to remove.
            if (window is MacroPageTabContainerWindow tabContainerWindow)
            {
                _OpenTabWindows.Remove(tabContainerWindow);
                Trace.TraceInformation("Tab window reference was removed");
            }

            // Tells Dragablz to close the emptied window, or to remove its layout branch when the
            // control sits inside a split layout.
            return TabEmptiedResponse.CloseWindowOrLayoutBranch;
        }
    }
}
