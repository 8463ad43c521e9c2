/*
 * Keeps one tab container of open editor pages, and the workspace shown in it, in step with a
 * shared active-pages service. Pages come in through messages or ActivateWorkspace, and the
 * collection-changed handler registers each added page with the service under this container's Id
 * and unregisters each removed one. Choosing a tab loads that page's workspace and activates it,
 * which sets CurrentWorkspace, the header, tab highlighting and the flyout margin. Message
 * handlers are live while IsActive is true, from the constructor until CleanUp, and busy messages
 * count only when they name the current workspace.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;

using Dragablz;

using SiMon_Classes;

using PelroVan.WPF.MacroEditorV2.Controls;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;
using PelroVan.WPF.MacroEditorV2.Views;
using PelroVan.WPF.MacroEditorV2.Views.Flyouts;

using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Diagnostics;
using System.Linq;
using System.Windows;

namespace PelroVan.WPF.MacroEditorV2.ViewModels;

public partial class MacroPageTabContainerViewModel : ObservableRecipient, IActivePagesViewModel, IRecipient<HighlightPageMessage>, IRecipient<AddPageToActivePagesMessage>, IEditorWorkspaceManager, IRecipient<WorkspaceIsBusyMessage>, ICleanUp
{
    /// <summary>
    /// Loads workspaces for pages; the constructor registers this container with it as a workspace
    /// manager.
    /// </summary>
    private readonly IEditorWorkspaceService _EditorWorkspaceService;
    /// <summary>
    /// Shared record of open pages and their parent container Ids, used so a page is not opened
    /// twice across containers.
    /// </summary>
    private readonly IActivePagesService _ActivePagesService;

    /// <summary>
    /// Bound to the selected tab; each change runs OnSelectedActivePageChanged, which loads and
    /// activates that page's workspace.
    /// </summary>
    [ObservableProperty]
    private EditorPageWrapper? _SelectedActivePage;
    /// <summary>
    /// Every add or remove goes through ActivePages_CollectionChanged, which keeps the active pages
    /// service in step.
    /// </summary>
    public ObservableCollection<EditorPageWrapper> ActivePages { get; } = new();

    /// <summary>
    /// Changes pass through OnCurrentWorkspaceChanging and OnCurrentWorkspaceChanged, which flip
    /// IsActiveWorkspace and raise WorkspaceChanged.
    /// </summary>
    [ObservableProperty]
    private IEditorWorkspace? _CurrentWorkspace;

    [ObservableProperty]
    public partial string CurrentPageHeader { get; set; } = "";

    [ObservableProperty]
    public partial Thickness FlyoutMargin { get; set; } = new Thickness();

    [ObservableProperty]
    public partial bool IsBusy { get; set; } = false;

    [ObservableProperty]
    public partial string BusyMessage { get; set; } = "";

    public MacroPageTabContainerViewModel(IActivePagesService activePagesService,  IInterTabClient interTabClient, IEditorWorkspaceService editorWorkspaceService, IPreviewLayerViewModel previewLayerViewModel, IEditorItemFlyoutMenuViewModel editorItemFlyoutMenuViewModel, ISettingsFlyoutMenuViewModel settingsFlyoutMenuViewModel, IMacroEditorMainMenuViewModel macroEditorMainMenuViewModel, IMessenger messenger) : base(messenger)
    {
        // A new GUID per instance; it is the parent key stored in the active pages service and
        // compared in HighlightPage.
        Id = Guid.NewGuid().ToString();
        // Setting IsActive on an ObservableRecipient registers the IRecipient handlers with the
        // messenger.
        IsActive = true;

        _EditorWorkspaceService = editorWorkspaceService;
        _ActivePagesService = activePagesService;
        PreviewLayerViewModel = previewLayerViewModel;
        EditorItemFlyoutMenuViewModel = editorItemFlyoutMenuViewModel;
        SettingsFlyoutMenuViewModel = settingsFlyoutMenuViewModel;
        MainMenuViewModel = macroEditorMainMenuViewModel;
        InterTabClient = interTabClient;

        // Subscribed before any page is added, so every later page is hooked and registered.
        ActivePages.CollectionChanged += ActivePages_CollectionChanged;

        // Passing this lets the service and the menu, flyout and preview view models call back
        // into this container.
        editorWorkspaceService.RegisterWorkspaceManager(this);
        macroEditorMainMenuViewModel.RegisterWorkspaceManager(this);
        editorItemFlyoutMenuViewModel.RegisterWorkspaceManager(this);
        previewLayerViewModel.RegisterWorkspaceManager(this);
    }

    public IPreviewLayerViewModel PreviewLayerViewModel { get; }
    public IEditorItemFlyoutMenuViewModel EditorItemFlyoutMenuViewModel { get; }
    public ISettingsFlyoutMenuViewModel SettingsFlyoutMenuViewModel { get; }
    public IMacroEditorMainMenuViewModel MainMenuViewModel { get; }
    public event EventHandler<IEditorWorkspace?>? WorkspaceChanged;

    public IInterTabClient InterTabClient { get; }
    public string Id { get; }

    [RelayCommand]
    private void OpenPageProperties(EditorPageWrapper? item)
    {
        // The pattern rejects both a null wrapper and a wrapper with no page.
        if (item?.Page is not { } p) return;

        Messenger.Send(new OpenEditorSettingsFlyoutMessage(PelroVan.WPF.MacroEditorV2.Enums.Flyout.EditorSettingsFlyoutMenuType.PageProperties, p));
    }

    [RelayCommand]
    private void ClearPage(EditorPageWrapper? item)
    {
        // Unlike export and properties, clearing sends the whole wrapper rather than its page.
        if (item == null) return;

        Messenger.Send(new ClearPageMessage(item));
    }

    [RelayCommand]
    private void ExportPage(EditorPageWrapper? item)
    {
        if (item?.Page is not { } p) return;

        Messenger.Send(new ExportPageMessage(p));
    }

    [RelayCommand]
    private void ClosePage(EditorPageWrapper? item)
    {
        if (item == null) return;

        // The collection handler then unhooks PropertyChanged and removes the page and its parent
        // link from the service.
        ActivePages.Remove(item);
    }
    
    [RelayCommand]
    private void SetActiveWorkspaceManager()
    {
        // Announces this container as the one now in use.
        ActiveWorkspaceManagerChangedMessage msg = new(this);
        Messenger.Send(msg);
    }

    public void Receive(AddPageToActivePagesMessage message)
    {
        EditorPageWrapper wrapper = message.PageWrapper;

        // The check asks the shared service, so a page already open in any container is not added
        // here again.
        if (_ActivePagesService.ContainsActivePage(wrapper)) return;

        ActivePages.Add(wrapper);
    }

    public void Receive(HighlightPageMessage message) => HighlightPage(message.PageWrapper);

    public void Receive(WorkspaceIsBusyMessage message)
    {
        IEditorWorkspace? w = message.Workspace;

        // A reference check: busy notices for any other workspace leave this container's overlay
        // unchanged.
        if (w != CurrentWorkspace) return;

        ShowBusy(message.IsBusy,message.Message);
    }

    private void ActivePages_CollectionChanged(object? sender, NotifyCollectionChangedEventArgs e)
    {
        int nrOfPages = ActivePages.Count;
        Trace.TraceInformation($"Tab container for pages now has {nrOfPages} items");

        // OfType drops items that are not wrappers; for a Replace both lists are set, so the old
        // page is unregistered and the new one registered.
        IEnumerable<EditorPageWrapper>? newItems = e.NewItems?.OfType<EditorPageWrapper>();
        IEnumerable<EditorPageWrapper>? oldItems = e.OldItems?.OfType<EditorPageWrapper>();

        if (newItems != null)
        {
            foreach (EditorPageWrapper wrapper in newItems)
            {
                wrapper.PropertyChanged += ActivePage_PropertyChanged;
                _ActivePagesService.AddToActivePages(wrapper);
                _ActivePagesService.RegisterParent(wrapper, Id);
            }
        }

        if (oldItems != null)
        {
            foreach (EditorPageWrapper wrapper in oldItems)
            {
                wrapper.PropertyChanged -= ActivePage_PropertyChanged;
                _ActivePagesService.RemoveFromActivePages(wrapper);
                _ActivePagesService.UnregisterParent(wrapper, Id);
            }
        }
    }

    /// <summary>
    /// Only logs selection changes and changes no state.
    /// </summary>
    private void ActivePage_PropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        if (sender is not EditorPageWrapper wrapper) return;

        string? propertyName = e.PropertyName;
        if (string.IsNullOrWhiteSpace(propertyName)) return;

        if (propertyName.Equals("IsCurrentlySelected"))
        {
            string activityMessage = wrapper.IsCurrentlySelected ? "selected" : "unselected";
            // Global configuration has no page header, so it gets its own log line.
            if (wrapper.WorkspaceType == WorkspaceType.GlobalConfiguration)
            {
                Trace.TraceInformation("Global configuration was " + activityMessage);

                return;
            }
            Trace.TraceInformation("Page " + wrapper.Header + " was " + activityMessage);
        }
    }

    public async Task ActivateWorkspace(EditorPageWrapper pageWrapper, IEditorWorkspace workspace)
    {
        if (pageWrapper == null) return;
        if (workspace == null) return;
        // Returning here means selecting the already current workspace does not rerun header,
        // highlight or margin steps.
        if (CurrentWorkspace == workspace) return;

        // Added first so HighlightPage can find the page in the service and see this container as
        // its parent.
        AddPageToActivePages(pageWrapper);

        CurrentWorkspace = workspace;

        SetCurrentPageHeader(pageWrapper);

        HighlightPage(pageWrapper);
        AdjustFlyoutMargins(workspace);

        // The body is synchronous; the completed task only fits the async signature.
        await Task.CompletedTask;
    }

    private void AddPageToActivePages(EditorPageWrapper wrapper)
    {
        if (_ActivePagesService.ContainsActivePage(wrapper)) return;

        ActivePages.Add(wrapper);
        SendActivity("Added " + wrapper.Header + " to active pages");
    }

    private void HighlightPage(EditorPageWrapper wrapper)
    {
        // Looks up the service's stored wrapper for this workspace type and page, which may be a
        // different instance from the argument.
        EditorPageWrapper? currentActivePage = _ActivePagesService.FindActivePage(wrapper.WorkspaceType, wrapper.Page);
        if (currentActivePage == null) return;

        // Pages whose parent is another container are ignored, so a broadcast highlight only acts
        // in the page's own container.
        if (!_ActivePagesService.TryGetParent(wrapper, out string? parent)) return;
        if (parent != Id) return;

        // Clearing every flag first leaves exactly one tab in this container marked selected.
        foreach (EditorPageWrapper page in ActivePages)
        {
            page.IsCurrentlySelected = false;
        }

        currentActivePage.IsCurrentlySelected = true;

        // The second lookup is limited to this container's ActivePages, giving the instance the
        // tab control is bound to.
        EditorPageWrapper? p = _ActivePagesService.FindActivePage(ActivePages, wrapper.WorkspaceType, wrapper.Page);
        if (p == null) return;

        if (SelectedActivePage == p) return;

        // This runs OnSelectedActivePageChanged, which reloads the workspace; ActivateWorkspace
        // then stops early if it is already current.
        SelectedActivePage = p;
    }

    private void SetCurrentPageHeader(EditorPageWrapper wrapper)
    {
        if (wrapper == null) return;

        // For example, a page whose PageHeader is "Main" gives "Current page: Main".
        if (wrapper.WorkspaceType == WorkspaceType.GlobalConfiguration)
        {
            CurrentPageHeader = "Global configuration";
            return;
        }
        EditorPage? page = wrapper.Page;
        if (page == null)
        {
            CurrentPageHeader = "Unknown page";
            return;
        }
        CurrentPageHeader = "Current page: " + page.PageHeader;
    }

    private void AdjustFlyoutMargins(IEditorWorkspace workspace)
    {
        CurrentEditorMode editorMode = workspace.CurrentMode;
        // Whether the mode shows a second editor bar decides the margin the item flyout view model
        // applies.
        bool hasSecondEditorBar = editorMode.HasSecondEditorBar();
        EditorItemFlyoutMenuViewModel.Receive(new ChangeFlyoutMarginMessage(workspace, hasSecondEditorBar));
    }

    /// <summary>
    /// Runs on every tab selection change, including those made by HighlightPage.
    /// </summary>
    async partial void OnSelectedActivePageChanged(EditorPageWrapper? oldValue, EditorPageWrapper? newValue)
    {
        if (oldValue != null)
        {
            oldValue.IsCurrentlySelected = false;
            SendActivity("New page on separate Window: " + oldValue.Header, MessagePriority.Default);

        }

        if (newValue == null) return;

        newValue.IsCurrentlySelected = true;

        // If loading yields null, ActivateWorkspace returns at its null check and the current
        // workspace stays as it was.
        IEditorWorkspace? workspace = await _EditorWorkspaceService.LoadWorkspace(newValue,false,null, false);

        await ActivateWorkspace(newValue, workspace!);

        SendActivity("New page on separate Window: " + newValue.Header,MessagePriority.Default);
    }

    /// <summary>
    /// Runs before the new value is stored, so the old workspace is deactivated and the new one
    /// activated before WorkspaceChanged is raised.
    /// </summary>
    partial void OnCurrentWorkspaceChanging(IEditorWorkspace? oldValue, IEditorWorkspace? newValue)
    {
        if (oldValue != null)
        {
            oldValue.IsActiveWorkspace = false;          
        }
        if (newValue != null)
        {
            newValue.IsActiveWorkspace = true;            
        }
    }

    partial void OnCurrentWorkspaceChanged(IEditorWorkspace? value)
    {
        if (value != null)
        {
            value.IsActiveWorkspace = true;
        }

        // Listeners get the new workspace, which may be null.
        WorkspaceChanged?.Invoke(this,value);
    }

    public void CleanUp()
    {
        // CleanUp unregisters from the workspace service and, by clearing IsActive, from the
        // messenger, so a closed container no longer takes add, highlight or busy messages. Pages
        // and the registrations with this container's own menu, flyout and preview view models
        // are left as they are.
        _EditorWorkspaceService.UnregisterWorkspaceManager(this);
        IsActive = false;
    }

    public void OpenItemSelectionFlyout(IEditorWorkspaceItem item)
    {
        // Maps the item's type to a flyout; both macro item types open Functions, and any other
        // type maps to Empty, which the overload ignores.
        EditorItemFlyoutMenuType menuType = item switch
        {
            DataKonfigItem => EditorItemFlyoutMenuType.Variables,
            MacroItem => EditorItemFlyoutMenuType.Functions,
            CustomVisuMacroItem => EditorItemFlyoutMenuType.Functions,
            TextAnnotationItem => EditorItemFlyoutMenuType.Annotations,
            _ => EditorItemFlyoutMenuType.Empty
        };
        OpenItemSelectionFlyout(menuType);
    }

    public void OpenItemSelectionFlyout(EditorItemFlyoutMenuType menuType)
    {
        if (menuType == EditorItemFlyoutMenuType.Empty) return;

        OpenEditorItemFlyoutMessage mes = new OpenEditorItemFlyoutMessage(menuType, true);
       // Called directly rather than through the messenger, so only this container's item flyout
       // view model opens.
       EditorItemFlyoutMenuViewModel.Receive(mes);
    }

    public void CloseFlyouts()
    {
       // Only the item flyout is closed; the settings flyout is left as it is.
       EditorItemFlyoutMenuViewModel.IsFlyoutOpen = false;
    }

    private void ShowBusy(bool isBusy, string message)
    {
        // Flag and text are set together, so hiding the busy state also replaces the message.
        IsBusy = isBusy;
        BusyMessage = message;
    }
    
    /// <summary>
    /// Defaults to Trace priority; page selection changes pass Default instead.
    /// </summary>
    public void SendActivity(string text, MessagePriority priority = MessagePriority.Trace)
    {
        AddMessageToEditorActivityMessage message = new AddMessageToEditorActivityMessage(text, priority);
        Messenger.Send(message);
    }

}
