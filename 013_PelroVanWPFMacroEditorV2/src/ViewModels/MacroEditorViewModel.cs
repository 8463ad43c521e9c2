/*
 * Coordinates the macro editor's workspaces, menus and preview layer. Messenger messages arrive
 * through the IRecipient Receive methods, and most are forwarded to every registered
 * IMacroEditorCommandReceiver. Opening a page loads its workspace through the workspace service
 * and then does one of two things: it activates the workspace, either in this editor or through
 * another workspace manager, or it only highlights the page where it is already shown. Activation
 * sets CurrentWorkspace, whose partial change hooks flip IsActiveWorkspace and raise
 * WorkspaceChanged, and then tells the receivers that the workspace changed. Busy, toast and
 * flyout state live in generated observable properties that the view binds to.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using CommunityToolkit.HighPerformance;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.Controls;
using Newtonsoft.Json;
using SiMon_Classes;
using PelroVan.WPF.Business;
using PelroVan.WPF.Messages.Async;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.MacroEditor;
using Simon_MobileAppWebsocketVBHandler;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public partial class MacroEditorViewModel : ObservableRecipient, IMacroEditorViewModel, IRecipient<SaveCurrentConfigurationMessage>, IRecipient<KeyPressMessageAsync>,
        IRecipient<InitialiseEditorCacheMessage>, IEditorWorkspaceManager, IRecipient<WorkspaceIsBusyMessage>,
        IRecipient<ActivateAllPageMacrosMessage>, IRecipient<AddNewPageMessage>, IRecipient<ChangeWorkspaceMessage>, IRecipient<CheckCachesInSyncMessage>,
        IRecipient<CheckForIssuesMessage>, IRecipient<ClearPageMessage>, IRecipient<DeactivateAllPageMacrosMessage>,
        IRecipient<EditorItemCacheUpdatedMessage>, IRecipient<ExportAllPagesMessage>, IRecipient<ExportPageMessage>,
        IRecipient<ImportPageMessage>, IRecipient<ReloadPageMessage>, IRecipient<RemovePageMessage>, IRecipient<RestoreHiddenPageMessage>,
        IRecipient<ShowIssuesForPageMessage>, IRecipient<UpdatePagePropertiesMessage>, IRecipient<PreviewHiddenPageMessage>, IRecipient<OpenWorkspaceForEditorPageMessage>
    {
        /// <summary>
        /// Backs CurrentMacroLimitOccurencesView. The constructor builds that view once over this
        /// exact instance, so the dictionary is readonly and must be changed in place, never
        /// replaced.
        /// </summary>
        private readonly Dictionary<EditorPageWrapper, int> _MacroLimitResults = [];
        /// <summary>
        /// Backs ActivePagesView. The view is created once over this instance, so items must be
        /// added to or removed from it rather than assigning a new collection.
        /// </summary>
        private readonly ObservableCollection<EditorPageWrapper> _ActivePages = [];
        private readonly IEditorWorkspaceService _EditorWorkspaceService;
        private readonly IActivePagesService _ActivePagesService;

        /// <summary>
        /// Each [ObservableProperty] field generates a public property without the underscore that
        /// raises PropertyChanged. Assign through that property, not the field, or bindings in the
        /// view won't update and the partial change hooks won't run.
        /// </summary>
        [ObservableProperty] private ICollectionView _AvailableWorkspaces = null!;
        [ObservableProperty] private bool _IsPageSearchActive = false;
        [ObservableProperty] private SearchType _PageSearchType;
        [ObservableProperty] private string _PageSearchFilterString = string.Empty;
        [ObservableProperty] private bool _HasFullAccess = false;
        [ObservableProperty] private bool _IsPreviewGridVisible;
        [ObservableProperty] private ICollectionView _ActivePagesView = null!;
        [ObservableProperty] private bool _IsSideMenuOpen;
        [ObservableProperty] private bool _IsPageMenuVisible = true;

        [ObservableProperty] private bool _IsItemSelectionVisible;
        [ObservableProperty] private bool _IsDatakonfigSelectionVisible;
        [ObservableProperty] private bool _IsPagesSelectionVisible;
        [ObservableProperty] private bool _IsUnlistedPagesSelectionVisible;
        [ObservableProperty] private bool _IsMacroSelectionVisible;
        [ObservableProperty] private bool _IsAnnotationSelectionVisible;
        [ObservableProperty] private bool _IsPagePropertyFlyoutVisible;
        [ObservableProperty] private bool _IsMacroLimitFlyoutVisible;
        [ObservableProperty] private bool _ShowMacroDescription = true;
        [ObservableProperty] private Thickness _FlyoutMargin = default;
        [ObservableProperty] private string _CurrentPageHeader = null!;
        [ObservableProperty] private string _CurrentPageDescription = null!;
        [ObservableProperty] private bool _CurrentPageNeedsHighPrivileges;
        [ObservableProperty] private int _CurrentMacroLimit = -1;
        [ObservableProperty] private clsMacroVorlage? _CurrentMacroLimitTemplate;
        [ObservableProperty] private ICollectionView _CurrentMacroLimitOccurencesView = null!;
        [ObservableProperty] private string _BusyMessage = "";
        [ObservableProperty] private string _ToastMessage = "";
        [ObservableProperty] private bool _IsBusy;
        [ObservableProperty] private bool _IsToastVisible;
        /// <summary>
        /// Setting the generated CurrentWorkspace property runs OnCurrentWorkspaceChanging and
        /// OnCurrentWorkspaceChanged below. Those hooks keep IsActiveWorkspace in step and raise
        /// WorkspaceChanged.
        /// </summary>
        [ObservableProperty] private IEditorWorkspace? _CurrentWorkspace;
        /// <summary>
        /// Registered receivers are only ever added here, never removed. Each Raise method
        /// enumerates this set, so the notification order follows HashSet enumeration, not
        /// necessarily registration order.
        /// </summary>
        private readonly HashSet<IMacroEditorCommandReceiver> _CommandReceiver = [];

        /// <summary>
        /// Passing controlMessenger to the base makes Messenger and ControlMessenger the same
        /// instance. Every Messenger.Send in this class therefore goes over the control messenger.
        /// </summary>
        public MacroEditorViewModel(clsCacheBase cache, clsUserProfile profile, IWebsocket websocket, ISimonDialogService dialogService,
            IMessenger controlMessenger, IMacroEditorCacheService cacheService, IEditorItemFlyoutMenuViewModelFactory editorItemFlyoutMenuViewModelFactory, ISettingsFlyoutMenuViewModelFactory settingsFlyoutMenuViewModelFactory,
            IActivePagesMasterViewModel activePagesViewModel, IEditorWorkspaceService editorWorkspaceService, IActivePagesService activePagesService,
            IPreviewLayerViewModelFactory previewLayerViewModelFactory, IMacroEditorMainMenuViewModelFactory mainMenuViewModelFactory) : base(controlMessenger)
        {
            Cache = cache;
            Profile = profile;
            Websocket = websocket;
            DialogService = dialogService;
            ControlMessenger = controlMessenger;
            CacheService = cacheService;
            // Each editor instance creates its own main menu, item flyout, settings flyout and
            // preview view models from the factories, so their state is not shared between
            // editors.
            IMacroEditorMainMenuViewModel mainMenuViewModel = mainMenuViewModelFactory.CreateViewModel();
            IEditorItemFlyoutMenuViewModel editorItemFlyoutVm = editorItemFlyoutMenuViewModelFactory.CreateViewModel();
            ISettingsFlyoutMenuViewModel settingsFlyoutVm = settingsFlyoutMenuViewModelFactory.CreateViewModel();
            IPreviewLayerViewModel previewVm = previewLayerViewModelFactory.CreateViewModel();
            
            ActivePagesViewModel = activePagesViewModel;
            EditorItemFlyoutMenuViewModel = editorItemFlyoutVm;
            SettingsFlyoutMenuViewModel = settingsFlyoutVm;
            PreviewLayerViewModel = previewVm;
            MainMenuViewModel = mainMenuViewModel;
            
            _EditorWorkspaceService = editorWorkspaceService;
            _ActivePagesService = activePagesService;
            // GetDefaultView returns the default view WPF keeps for that collection instance. Any
            // other binding to the same collection shares its sorting and filtering.
            CurrentMacroLimitOccurencesView = CollectionViewSource.GetDefaultView(_MacroLimitResults);
            ActivePagesView = CollectionViewSource.GetDefaultView(_ActivePages);
            
            // This instance is registered as workspace manager with the service and the child view
            // models before IsActive is set. Setting IsActive to true lets ObservableRecipient
            // register the IRecipient handlers, so no message is handled before all fields above
            // are assigned.
            editorWorkspaceService.RegisterWorkspaceManager(this);
            mainMenuViewModel.RegisterWorkspaceManager(this);
            editorItemFlyoutVm.RegisterWorkspaceManager(this);
            previewVm.RegisterWorkspaceManager(this);

            IsActive = true;
        }

        public clsCacheBase Cache { get; }
        public clsUserProfile Profile { get; }
        public IWebsocket Websocket { get; }
        public ISimonDialogService DialogService { get; }
        public IMessenger ControlMessenger { get; }
        public IMacroEditorCacheService CacheService { get; }

        public IActivePagesMasterViewModel ActivePagesViewModel { get; }
        public IMacroEditorMainMenuViewModel MainMenuViewModel { get; }
        public IEditorItemFlyoutMenuViewModel EditorItemFlyoutMenuViewModel { get; }
        public ISettingsFlyoutMenuViewModel SettingsFlyoutMenuViewModel { get; }

        public IPreviewLayerViewModel PreviewLayerViewModel { get; }

        /// <summary>
        /// Static, so the value is shared by every editor instance, not held per editor.
        /// </summary>
        public static EditorPrivileges EditorPrivileges { get; set; }

        /// <summary>
        /// Raised from OnCurrentWorkspaceChanged each time CurrentWorkspace is assigned a different
        /// value.
        /// </summary>
        public event EventHandler<IEditorWorkspace>? WorkspaceChanged;

        /// <summary>
        /// Replies with the handler's task without awaiting it. That task always ends with false,
        /// so the sender never sees the key as handled.
        /// </summary>
        public void Receive(KeyPressMessageAsync message)
        {
            message.Reply(KeyPressMessageHandler(message));
        }

        /// <summary>
        /// Generates SetActiveWorkspaceManagerCommand. It broadcasts this instance so other parts
        /// of the editor can learn which workspace manager is active.
        /// </summary>
        [RelayCommand]
        private void SetActiveWorkspaceManager()
        {
            ActiveWorkspaceManagerChangedMessage message =
                new ActiveWorkspaceManagerChangedMessage(this);
            Messenger.Send(message);
        }

        /// <summary>
        /// Generates an async HandleKeyPressCommand that takes the Key as its parameter. It uses
        /// the same shortcut logic as the KeyPressMessageAsync route.
        /// </summary>
        [RelayCommand]
        private async Task HandleKeyPress(Key key)
        {
            await KeyboardShortcutHandler(key);
        }
        
        private async Task<bool> KeyPressMessageHandler(KeyPressMessageAsync message)
        {
            KeyEventArgs args = message.KeyPressArgs;
            await KeyboardShortcutHandler(args.Key);
            return false;
        }

        /// <summary>
        /// Ctrl state is read once, before the switch. Escape resets the preview whatever modifiers
        /// are held. Ctrl+S is only traced, and Ctrl+F opens the search flyout. S or F without
        /// Ctrl, and any other key, do nothing. Every path returns false and the method completes
        /// synchronously.
        /// </summary>
        private async Task<bool> KeyboardShortcutHandler(Key key)
        {
            bool ctrlPressed = HotkeyHelper.CtrlPressed();
            switch (key)
            {
                case Key.Escape:
                    Trace.TraceInformation($"{Key.Escape} recognized");
                    ResetPreview();
                    return false;
                case Key.S:
                    if (!ctrlPressed) break;
                    Trace.TraceWarning($"Ctrl + {Key.S} recognized");
                    break;
                case Key.F:
                    if (!ctrlPressed) break;
                    Trace.TraceWarning($"Ctrl + {Key.F} recognized");
                    OpenEditorSearch();
                    break;
            }

            await Task.CompletedTask;
            return false;
        }

        private void OpenEditorSearch()
        {
            // Any exception from Send, including one thrown by a recipient handling the message
            // during the call, is swallowed and only traced. A failing search flyout therefore
            // never breaks key handling.
            try
            {
                Messenger.Send(new OpenEditorSettingsFlyoutMessage(EditorSettingsFlyoutMenuType.Search));
            }
            catch (Exception)
            {
                Trace.TraceInformation("Failed to open editor search");
            }
        }

        /// <summary>
        /// Turning busy off also clears BusyMessage, so old text is not shown the next time busy is
        /// turned on without a message.
        /// </summary>
        private void ShowBusy(bool busy, string message = "")
        {
            if (busy)
            {
                BusyMessage = message;
                IsBusy = true;
            }
            else
            {
                IsBusy = false;
                BusyMessage = "";
            }
        }

        /// <summary>
        /// The toast is hidden first, then shown again after a 50 ms pause. The view then sees
        /// IsToastVisible go from false to true even when a toast is already visible, so a repeated
        /// message is shown again.
        /// </summary>
        private async Task ShowToast(string message)
        {
            IsToastVisible = false;
            await Task.Delay(50);
            ToastMessage = message;
            IsToastVisible = true;
        }
        
        /// <summary>
        /// CanExecute is checked first, so pressing Escape when the preview command can't run does
        /// nothing instead of running the command.
        /// </summary>
        private void ResetPreview()
        {
            IRelayCommand command = PreviewLayerViewModel.ResetPreviewCommand;
            if (command.CanExecute(null)) command.Execute(null);
        }

        #region IMacroEditorViewCommandReceivers

        /// <summary>
        /// Registering the same receiver twice has no effect, so a receiver is notified once per
        /// message however often it registers.
        /// </summary>
        public void RegisterCommandReceiver(IMacroEditorCommandReceiver commandReceiver)
        {
            if (_CommandReceiver.Contains(commandReceiver)) return;

            _CommandReceiver.Add(commandReceiver);
        }

        /// <summary>
        /// Each message handler passes its payload to the matching fan-out method, which calls the
        /// same operation on every registered receiver. If no receiver is registered, the message
        /// has no effect.
        /// </summary>
        public void Receive(ActivateAllPageMacrosMessage message) => RaiseActivateAllPageMacros(message.Page);
        public void Receive(AddNewPageMessage message) => RaiseAddNewPageMessage(message.Page);
        public void Receive(ChangeWorkspaceMessage message) => RaiseChangeWorkspace(message.Data);
        public void Receive(CheckCachesInSyncMessage message) => RaiseCheckCachesInSync();
        public void Receive(CheckForIssuesMessage message) => RaiseCheckForIssues();
        public void Receive(ClearPageMessage message) => RaiseClearPage(message.PageWrapper);
        public void Receive(DeactivateAllPageMacrosMessage message) => RaiseDeactivateAllPageMacros(message.Page);
        public void Receive(EditorItemCacheUpdatedMessage message) => RaiseEditorItemCacheUpdated();
        public void Receive(ExportAllPagesMessage message) => RaiseExportAllPages();
        public void Receive(ExportPageMessage message) => RaiseExportPage(message.Page);
        public void Receive(ImportPageMessage message) => RaiseImportPage();
        public void Receive(ReloadPageMessage message) => RaiseReloadPage(message.PageWrapper);
        public void Receive(RemovePageMessage message) => RaiseRemovePage(message.Page);
        public void Receive(RestoreHiddenPageMessage message) => RaiseRestoreHiddenPage(message.Page);
        public void Receive(SaveCurrentConfigurationMessage message) => RaiseSave();
        public void Receive(ShowIssuesForPageMessage message) => RaiseShowIssuesForPage(message.Page);
        public void Receive(UpdatePagePropertiesMessage message) => RaiseUpdatePageProperties(message.Page);
        public void Receive(PreviewHiddenPageMessage message) => PreviewHiddenPage(message.Page);

        private void RaiseSave()
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.Save();
        }

        private void RaiseEditorItemCacheUpdated()
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.EditorItemCacheUpdated();
        }

        /// <summary>
        /// Forwards a requested workspace change that arrives by message. It differs from
        /// RaiseWorkspaceChanged, which ActivateWorkspace calls after the switch has happened.
        /// </summary>
        private void RaiseChangeWorkspace(ChangeEditorWorkspaceData instruction)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.ChangeWorkspace(instruction);
        }

        /// <summary>
        /// Called only from ActivateWorkspace, after CurrentWorkspace and the header are updated,
        /// so receivers see the new state.
        /// </summary>
        private void RaiseWorkspaceChanged(ChangeEditorWorkspaceData instruction)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.WorkspaceChanged(instruction);
        }

        private void RaiseActivateAllPageMacros(EditorPage page)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.ActivateAllPageMacros(page);
        }

        private void RaiseAddNewPageMessage(EditorPage page)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.AddPage(page);
        }

        private void RaiseDeactivateAllPageMacros(EditorPage page)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.DeactivateAllPagesMacros(page);
        }

        private void RaiseExportPage(EditorPage page)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.ExportPage(page);
        }

        private void RaiseExportAllPages()
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.ExportAllPages();
        }

        private void RaiseImportPage()
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.ImportPage();
        }

        private void RaiseUpdatePageProperties(EditorPage page)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.UpdatePageProperties(page);
        }

        /// <summary>
        /// Fans out like the Raise methods, even though its name lacks the Raise prefix.
        /// </summary>
        private void PreviewHiddenPage(EditorPage page)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.PreviewHiddenPage(page);
        }

        private void RaiseRestoreHiddenPage(EditorPage page)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.RestoreHiddenPage(page);
        }

        private void RaiseClearPage(EditorPageWrapper wrapper)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.ClearPage(wrapper);
        }

        private void RaiseReloadPage(EditorPageWrapper wrapper)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.ReloadPage(wrapper);
        }

        private void RaiseRemovePage(EditorPage page)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.RemovePage(page);
        }

        private void RaiseCheckCachesInSync()
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.CheckCachesInSync();
        }

        private void RaiseCheckForIssues()
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.CheckForIssues();
        }

        private void RaiseShowIssuesForPage(EditorPage page)
        {
            foreach (IMacroEditorCommandReceiver receiver in _CommandReceiver)
                receiver.ShowIssuesForPage(page);
        }
        #endregion

        #region FlyoutMenuEvents
        /// <summary>
        /// Picks the flyout menu from the item's runtime type. Any type not listed maps to Empty,
        /// which the overload below ignores, so such items open no flyout.
        /// </summary>
        public void OpenItemSelectionFlyout(IEditorWorkspaceItem item) 
        {
            EditorItemFlyoutMenuType menuType = item switch
            {
                DataKonfigItem => EditorItemFlyoutMenuType.Variables,
                MacroItem => EditorItemFlyoutMenuType.Functions,
                TextAnnotationItem => EditorItemFlyoutMenuType.Annotations,
                _ => EditorItemFlyoutMenuType.Empty
            };
            
            OpenItemSelectionFlyout(menuType); 
        }

        /// <summary>
        /// The message is given straight to this editor's own flyout view model instead of being
        /// broadcast, so only this editor's item flyout reacts.
        /// </summary>
        public void OpenItemSelectionFlyout(EditorItemFlyoutMenuType menuType)
        {
            if (menuType == EditorItemFlyoutMenuType.Empty) return;
            OpenEditorItemFlyoutMessage message = new OpenEditorItemFlyoutMessage(menuType, true);
            EditorItemFlyoutMenuViewModel.Receive(message);
        }

        /// <summary>
        /// Closes only the item selection flyout. The settings flyout and the preview layer are
        /// left as they are.
        /// </summary>
        public void CloseFlyouts()
        {
            EditorItemFlyoutMenuViewModel.IsFlyoutOpen = false;
        }
        #endregion

        #region IRecipients

        /// <summary>
        /// Being async void, this returns to the messenger before the workspace is opened. A
        /// missing page or a null result from OpenWorkspace ends it quietly. Navigation happens
        /// only when the target is an IPlaceableEditorItem.
        /// </summary>
        public async void Receive(OpenWorkspaceForEditorPageMessage message)
        {
            EditorPageWrapper? pageWrapper = message.EditorPageWrapper;
            if (pageWrapper == null) return;
            
            IEditorWorkspace? workspace = await OpenWorkspace(pageWrapper, message.Manager);
            if (workspace == null) return;

            IPlaceableEditorItem? navigationTarget = message.NavigationTarget as IPlaceableEditorItem;
            if (navigationTarget != null)
            {
                workspace.BringIntoView(navigationTarget);
            }
        }

        /// <summary>
        /// Cache initialisation adds a global configuration page, with no EditorPage, to the active
        /// pages list.
        /// </summary>
        public void Receive(InitialiseEditorCacheMessage message) 
        {
            AddPageToActivePages(WorkspaceType.GlobalConfiguration);
        }

        /// <summary>
        /// Busy messages from any workspace other than CurrentWorkspace are ignored, so a
        /// background workspace cannot cover the current one with a busy overlay.
        /// </summary>
        public void Receive(WorkspaceIsBusyMessage message)
        {
            IEditorWorkspace workspace = message.Workspace;
            if (workspace != CurrentWorkspace) return;
            
            ShowBusy(message.IsBusy, message.Message);
        }

        /// <summary>
        /// The workspace is always loaded first. If the page is not active yet, it is activated by
        /// the given manager, or by this instance when none is given. If it is already active, its
        /// parent id decides: "ActivePageMaster" activates it here, and any other parent only
        /// highlights it where it is shown. A missing or blank parent returns null, so the caller
        /// skips navigation.
        /// </summary>
        private async Task<IEditorWorkspace?> OpenWorkspace(EditorPageWrapper pageWrapper, IEditorWorkspaceManager? manager)
        {
            if (pageWrapper == null) return null;
            IEditorWorkspace? workspace = await _EditorWorkspaceService.LoadWorkspace(pageWrapper);

            if (!_ActivePagesService.ContainsActivePage(pageWrapper))
            {
                if (manager != null)
                {
                    await manager.ActivateWorkspace(pageWrapper, workspace);
                    return workspace;
                }
                
                await ActivateWorkspace(pageWrapper, workspace);
                return workspace;
            }
            
            if(!_ActivePagesService.TryGetParent(pageWrapper, out string? parentId)) return null;
            if (string.IsNullOrWhiteSpace(parentId)) return null;

            if (parentId == "ActivePageMaster")
            {
                await ActivateWorkspace(pageWrapper, workspace);
                return workspace;
            }
            
            HighlightPage(pageWrapper);
            return workspace;
        }


        /// <summary>
        /// A null wrapper changes nothing. The steps run in this order: the page is added to the
        /// active list, then CurrentWorkspace is set (firing the change hooks and the event), then
        /// the header, highlight and flyout margin are updated. Receivers are told last, together
        /// with the service's current ActiveWorkspaceManager.
        /// </summary>
        public async Task ActivateWorkspace(EditorPageWrapper? pageWrapper, IEditorWorkspace workspace)
        {
            if (pageWrapper == null) return;
            AddPageToActivePages(pageWrapper);

            CurrentWorkspace = workspace;
            CurrentPageHeader = pageWrapper.Header;
            HighlightPage(pageWrapper);

            AdjustFlyoutMargins(workspace);
            RaiseWorkspaceChanged(new ChangeEditorWorkspaceData(pageWrapper.WorkspaceType, pageWrapper.Page, pageWrapper.ContentPosition, _EditorWorkspaceService.ActiveWorkspaceManager));

            await Task.CompletedTask;
        }

        /// <summary>
        /// Wraps a workspace type and an optional page, for example GlobalConfiguration with no
        /// page, in a new EditorPageWrapper.
        /// </summary>
        private void AddPageToActivePages(WorkspaceType workspaceType, EditorPage? page = null)
        {
            AddPageToActivePages(new EditorPageWrapper(workspaceType, page));
        }

        private void AddPageToActivePages(EditorPageWrapper pageWrapper)
        {
            // Given directly to ActivePagesViewModel rather than sent over the messenger, so only
            // this editor's active page list receives it.
            AddPageToActivePagesMessage message = new AddPageToActivePagesMessage(pageWrapper);
            ActivePagesViewModel.Receive(message);
        }

        private void HighlightPage(EditorPageWrapper pageWrapper)
        {
            // Broadcast over the messenger so any page list that shows this page can highlight it.
            Messenger.Send(new HighlightPageMessage(pageWrapper));
        }

        /// <summary>
        /// The item flyout's margin depends on whether the workspace's current mode shows a second
        /// editor bar. The flyout view model applies the change.
        /// </summary>
        private void AdjustFlyoutMargins(IEditorWorkspace workspace)
        {
            if (workspace == null) return;
            CurrentEditorMode currentMode = workspace.CurrentMode;
            bool hasSecondEditorBar = currentMode.HasSecondEditorBar();
            EditorItemFlyoutMenuViewModel.Receive(new ChangeFlyoutMarginMessage(workspace, hasSecondEditorBar));
        }

        /// <summary>
        /// Runs before the field changes. The outgoing workspace is marked inactive and the
        /// incoming one active, so at most one of the two ever holds the flag.
        /// </summary>
        partial void OnCurrentWorkspaceChanging(IEditorWorkspace? oldValue, IEditorWorkspace? newValue)
        {
            if (oldValue != null) oldValue.IsActiveWorkspace = false;
            if (newValue != null) newValue.IsActiveWorkspace = true;
        }

        /// <summary>
        /// Marks the new workspace active again and then raises WorkspaceChanged. When
        /// CurrentWorkspace was set to null, handlers receive null as the workspace.
        /// </summary>
        partial void OnCurrentWorkspaceChanged(IEditorWorkspace? value)
        {
            if (value != null) value.IsActiveWorkspace = true;
            WorkspaceChanged?.Invoke(this, CurrentWorkspace!);
        }
        #endregion
    }
}
