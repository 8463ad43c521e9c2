/*
 * Caches editor workspaces, one for the global configuration and one per page, and builds them on
 * demand from item caches loaded through a loading service. A load reuses a cached workspace when
 * no reload is forced and its read-only state fits the request; otherwise it cleans the old one up
 * and loads a fresh item cache. It then creates a workspace wired to shared services and events,
 * generates its items and shows it in a modal render window. When that window has rendered, a
 * handler generates input/output connections from trigger macros computed over the same cache,
 * sets item references and closes the window after a delay. Messenger messages switch the active
 * manager and push new references to the global and paged workspaces.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using MahApps.Metro.Controls;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using PelroVan.WPF.Business;
using PelroVan.WPF.Controls;
using PelroVan.WPF.MacroEditorV2.Business;
using PelroVan.WPF.MacroEditorV2.Controls;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Windows;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Extensions;
using SiMon_Common.DataStructures;
using SiMon_Common.Messages;

namespace PelroVan.WPF.MacroEditorV2.Services;

public class EditorWorkspaceService : ObservableRecipient, IEditorWorkspaceService, 
IRecipient<RefreshItemReferencesMessage>, IRecipient<ActiveWorkspaceManagerChangedMessage>
{
    /// <summary>
    /// Pairs a workspace with the item cache it was generated from; FinishLoading and
    /// GetGlobalItemCache read the cache back from this pair.
    /// </summary>
    private record CachedWorkspaceData(IEditorWorkspace Workspace, EditorItemCache EditorItemCache);

    /// <summary>
    /// Null until the first successful global load, and null again after a reload clears it and the
    /// new item cache fails to load.
    /// </summary>
    private CachedWorkspaceData? _CachedWorkspaceForGlobalConfiguration = null;
    /// <summary>
    /// Each page has at most one entry here, because LoadPagedWorkspace removes the old entry
    /// before adding a new one for the same page.
    /// </summary>
    private readonly BiDictionary<EditorPage, CachedWorkspaceData> _CachedWorkspaces = new BiDictionary<EditorPage, CachedWorkspaceData>();

    private readonly clsCacheBase _SimonCache;
    private readonly IEditorItemCacheLoadingService _CacheLoadingService;
    private readonly IEditorSearchStatusService _SearchStatusService;
    private readonly IPageSearchService _SearchService;
    private readonly IWebsocket _Socket;
    private readonly ISimonDialogService _DialogService;
    private readonly IMessenger _Messenger;
    private readonly IEditorMacroSNameGenerator _EditorMacroSNameGenerator;
    private readonly ICommunicationService _CommunicationService;
    private readonly ILogger? _Logger;

    /// <summary>
    /// ActiveWorkspaceManager is not picked from this list; it is set only through
    /// ActiveWorkspaceManagerChangedMessage.
    /// </summary>
    private readonly List<IEditorWorkspaceManager> _RegisteredWorkspaceManagers = new List<IEditorWorkspaceManager>();

    public EditorWorkspaceService(clsCacheBase simonCache, IEditorItemCacheLoadingService cacheLoadingService,
        IEditorSearchStatusService searchStatusService, IPageSearchService searchService, IWebsocket socket, 
        ISimonDialogService dialogService, IMessenger messenger, IEditorMacroSNameGenerator editorMacroSNameGenerator,
        ICommunicationService communicationService, ILogger? logger = null) : base(messenger)
    {
        _SimonCache = simonCache;
        _CacheLoadingService = cacheLoadingService;
        _SearchStatusService = searchStatusService;
        _SearchService = searchService;
        _Socket = socket;
        _DialogService = dialogService;
        _Messenger = messenger;
        _EditorMacroSNameGenerator = editorMacroSNameGenerator;
        _CommunicationService = communicationService;
        _Logger= logger;

        // Activating the recipient registers it with the messenger for both IRecipient message
        // types; without this neither Receive method would be called.
        IsActive = true;
    }

    public IEditorWorkspaceManager? ActiveWorkspaceManager { get; private set; }

    public void Receive(ActiveWorkspaceManagerChangedMessage message)
    {
        IEditorWorkspaceManager? manager = message.WorkspaceManager;
        // A repeated message for the same manager returns early with no trace; a null manager is
        // accepted and clears the active manager.
        if (ActiveWorkspaceManager == manager) return;

        ActiveWorkspaceManager = manager;
        Trace.TraceInformation("Active workspace manager has changed");
    }

    public void Receive(RefreshItemReferencesMessage message)
    {
       var triggerMacros = message.TriggerMacros;
        RefreshAllReferences(triggerMacros);
    }

    private void RefreshAllReferences(List<DataKonfigTriggerMacro> triggerMacros)
    {
        // The global workspace exists only after LoadGlobalWorkspace has succeeded, so it is
        // skipped until then.
        if (_CachedWorkspaceForGlobalConfiguration != null)
        {
            _CachedWorkspaceForGlobalConfiguration.Workspace.SetReferences(triggerMacros);
        }

        // Only cached paged workspaces get the new references; a workspace from
        // CreateEmptyWorkspace is never cached and is not reached here.
        foreach ((var page, CachedWorkspaceData data) in _CachedWorkspaces)
        {
            IEditorWorkspace x = data.Workspace;
            x.SetReferences(triggerMacros);
        }
    }

    public void RegisterWorkspaceManager(IEditorWorkspaceManager workspaceManager)
    {
        Trace.TraceInformation("A new workspace manager has registered");
        // Unregistering must pass the same instance so that -= detaches this handler again.
        workspaceManager.WorkspaceChanged += WorkspaceManager_WorkspaceChanged;
        _RegisteredWorkspaceManagers.Add(workspaceManager);
    }

    public void UnregisterWorkspaceManager(IEditorWorkspaceManager workspaceManager)
    {
        Trace.TraceInformation("A workspace manager was unregistered");
        workspaceManager.WorkspaceChanged -= WorkspaceManager_WorkspaceChanged;
        _RegisteredWorkspaceManagers.Remove(workspaceManager);

        // Clearing the active manager here keeps the service from pointing at a manager that no
        // longer raises events to it.
        if (ActiveWorkspaceManager == workspaceManager) ActiveWorkspaceManager = null;
    }

    private void WorkspaceManager_WorkspaceChanged(object? sender, IEditorWorkspace? workspace)
    {
        // A null workspace is ignored, so nothing is traced for it.
        if (workspace == null) return;

        string workspaceInfo = GetWorkspaceInfo(workspace);
        Trace.TraceInformation($"Workspace for workspace manager has changed, active workspace is now: {workspaceInfo}");
    }
    
    public async Task<IEditorWorkspace?> LoadWorkspace(EditorPageWrapper wrapper, bool forceReload = false, IProgress<clsDateString>? progress = null, bool readOnly = false)
    {
        return await LoadWorkspace(wrapper.WorkspaceType, wrapper.Page, forceReload, progress, readOnly);
    }

    public async Task<IEditorWorkspace?> LoadWorkspace(WorkspaceType type, EditorPage? page, bool forceReload = false, IProgress<clsDateString>? progress = null, bool readOnly = false)
    {
        // Every type other than GlobalConfiguration takes the paged path, where a null page yields
        // null.
        if (type == WorkspaceType.GlobalConfiguration)
        {
            return await LoadGlobalWorkspace(forceReload, progress, readOnly);
        }
        else
        {
            return await LoadPagedWorkspace(page, forceReload, progress, readOnly);
        }
    }

    public async Task<IEditorWorkspace?> LoadGlobalWorkspace(bool forceReload = false, IProgress<clsDateString>? progress = null, bool readOnly = false)
    {
        var cachedWorkspaceData = _CachedWorkspaceForGlobalConfiguration;

        // Logic to use cached workspace if possible, and if not forced to reload
        if (cachedWorkspaceData != null)
        {
            var cachedDatasMode = cachedWorkspaceData.Workspace.CurrentMode;
            // A read-only request needs a READ_ONLY workspace; an editable request accepts any
            // other mode. For example, a cached INFO workspace with readOnly false matches and is
            // returned as is.
            bool modeMatches = readOnly ? cachedDatasMode == CurrentEditorMode.READ_ONLY : cachedDatasMode != CurrentEditorMode.READ_ONLY;

            // Both operands are plain bools, so & behaves like &&: with forceReload true the
            // workspace is rebuilt even when the mode matches.
            if (!forceReload & modeMatches) return cachedWorkspaceData.Workspace;

            // cleanup data before creating a new one
            cachedWorkspaceData.Workspace?.CleanUp();
            // The field is cleared before the await, so if the new item cache fails to load, the
            // cleaned-up workspace is not handed out on a later call.
            _CachedWorkspaceForGlobalConfiguration = null;
        }

        EditorItemCache? itemCache = await LoadItemCacheForGlobalConfig();
        if (itemCache == null)
        {
            TraceHelper.TraceTodo("Message for global config item cache could not load", nameof(LoadGlobalWorkspace));
            return null;
        }

        // CreateWorkspace already subscribes the workspace events, so only the global flag is set
        // here.
        EditorWorkspace workspace = CreateWorkspace(readOnly);
        workspace.IsGlobalWorkspace = true;

        await workspace.GenerateWorkspaceItems(itemCache, _SimonCache, _Socket, _EditorMacroSNameGenerator, _Logger, progress);

        // This must be stored before RenderWorkspace runs, because the render window's handler
        // calls FinishLoading, which looks the item cache up here and returns without building
        // connections if it is missing.
        _CachedWorkspaceForGlobalConfiguration = new CachedWorkspaceData(workspace, itemCache);

        // RenderWorkspace blocks in ShowDialog until the render window closes, so the workspace
        // returned below has already had its connections and item references set.
        RenderWorkspace(workspace);

        return workspace;
    }

    public async Task<IEditorWorkspace?> LoadPagedWorkspace(EditorPage? page, bool forceReload = false, IProgress<clsDateString>? progress = null, bool readOnly = false)
    {
        // A null page returns null without touching the cache.
        if (page == null) return null;

        if (_CachedWorkspaces.TryGetValueByKey1(page, out CachedWorkspaceData? cachedWorkspaceData))
        {
            var cachedDatasMode = cachedWorkspaceData.Workspace.CurrentMode;
            bool modeMatches = readOnly ? cachedDatasMode == CurrentEditorMode.READ_ONLY : cachedDatasMode != CurrentEditorMode.READ_ONLY;

            if (!forceReload & modeMatches) return cachedWorkspaceData.Workspace;

            // cleanup data before creating a new one
            cachedWorkspaceData.Workspace?.CleanUp();
            // The stale entry has to go before the Add below, so the page maps to the new
            // workspace only.
            _CachedWorkspaces.RemoveByKey1(page);
        }

        EditorItemCache? itemCache = await LoadItemCacheForPage(page);
        if (itemCache == null)
        {
            TraceHelper.TraceTodo("Message for page config item cache could not load", nameof(LoadPagedWorkspace));
            return null;
        }

        EditorWorkspace workspace = CreateWorkspace(readOnly);

        // Unlike the global path, the entry is cached before items are generated; either way it is
        // in place before RenderWorkspace, where FinishLoading finds it by workspace reference.
        _CachedWorkspaces.Add(page, new CachedWorkspaceData(workspace, itemCache));

        await workspace.GenerateWorkspaceItems(itemCache, _SimonCache, _Socket, _EditorMacroSNameGenerator, _Logger, progress);

        RenderWorkspace(workspace);

        return workspace;
    }

    private void RenderWorkspace(EditorWorkspace workspace)
    {
        // The measured time covers the whole modal display, including FinishLoading and the
        // one-second close delay.
        var sw = Stopwatch.StartNew();

        var contentGrid = new Grid
        {
            Margin = new Thickness(10)
        };
        // The workspace and the busy control share the grid's single cell; the later-added busy
        // control draws on top and hides the workspace while it initialises.
        contentGrid.Children.Add(workspace);

        // Add a busy indicator while waiting for window to render
        var busyControl = new BusyControl
        {
            IsBusy = true,
            BusyMessage = "Please wait, initialising.. "
        };
        contentGrid.Children.Add(busyControl);

        var window = new PageRenderWindow
        {
            Content = contentGrid,
            WindowStartupLocation = WindowStartupLocation.CenterScreen,
            Height = 200,
            Width = 300,
            Title = "Please wait..",
        };
        // The handler is attached before ShowDialog because ContentRendered fires while the dialog
        // is already showing.
        window.ContentRendered += Window_ContentRendered;
        // ShowDialog runs a nested dispatcher loop, so the async handler's continuations still
        // run, and the call returns only when CloseRenderWindow closes the window.
        window.ShowDialog();

        sw.TraceTime("Rendering workspace", false, nameof(RenderWorkspace));
    }

    /// <summary>
    /// The workspace is found again from the window's grid rather than captured, so one handler
    /// serves every render window.
    /// </summary>
    private async void Window_ContentRendered(object? sender, EventArgs e)
    {
        Trace.TraceInformation("Render-window has its content rendered");

        // Return if could not cast sender to window type
        if (sender is not MetroWindow window) return;

        // Return if not containing a content grid
        if (window.Content is not Grid contentGrid) return;

        // Get editor workspace
        EditorWorkspace? foundWorkspace = null;
        // Only the first EditorWorkspace child is used; the busy control is skipped by the type
        // test.
        foreach (var child in contentGrid.Children)
        {
            if (child is EditorWorkspace workspace)
            {
                foundWorkspace = workspace;
                break;
            }
        }

        if (foundWorkspace == null) return;

        // Finish loading
        await FinishLoading(foundWorkspace);

        // Set item references
        foundWorkspace.SetItemReferences();

        // Close window
        await CloseRenderWindow(window);
    }

    private static async Task CloseRenderWindow(Window window)
    {
        // The busy indicator stays visible for this one second after loading has finished.
        await Task.Delay(1000);

        // Return if not containing a content grid
        if (window.Content is not Grid contentGrid) return;

        foreach (UIElement child in contentGrid.Children)
        {
            if (child is BusyControl busyControl)
            {
                busyControl.IsBusy = false;
            }
        }

        // Clearing the children detaches the workspace from this grid, so it can be placed in
        // another visual parent after the dialog, since a WPF element can have only one parent.
        contentGrid.Children.Clear();

        window.Close();
    }

    /// <summary>
    /// Finds the item cache that built the workspace and generates its input/output connections
    /// from trigger macros computed over that cache; a workspace not found in either cache, such as
    /// one from CreateEmptyWorkspace, returns with nothing done.
    /// </summary>
    public async Task FinishLoading(IEditorWorkspace workspace)
    {
        EditorItemCache? itemCache;
        
        if (workspace == null) return;

        if (workspace.IsGlobalWorkspace)
        {
            var cachedData = _CachedWorkspaceForGlobalConfiguration;
            if (cachedData == null) return;

            itemCache = cachedData.EditorItemCache;
        }
        else
        {
            // The paged workspaces are searched linearly, matching on workspace reference
            // equality.
            CachedWorkspaceData? foundWorkspaceData = _CachedWorkspaces.Select(x => x.Item2).FirstOrDefault(x => x.Workspace == workspace);
            if (foundWorkspaceData == null) return;

            itemCache = foundWorkspaceData.EditorItemCache;
        }
        //generate im- and output connections
        List<DataKonfigTriggerMacro> triggerMacros = GetTriggerMacros(itemCache);

        await workspace.GenerateIOConnections(itemCache, triggerMacros);
    }

    private async Task<EditorItemCache?> LoadItemCacheForGlobalConfig()
    {
        return await _CacheLoadingService.LoadGlobalContent();
    }

    private async Task<EditorItemCache?> LoadItemCacheForPage(EditorPage page)
    {
        return await _CacheLoadingService.LoadPageContent(page);
    }

    public List<DataKonfigTriggerMacro> GetTriggerMacros(EditorItemCache itemCache)
    {
        // A new evaluator is built per call over the shared cache, the given item cache and the
        // name generator.
        var editorResultEvaluator = new EditorResultEvaluator(_SimonCache, itemCache, _EditorMacroSNameGenerator);
        return editorResultEvaluator.CreateCustomTriggerMacroData();
    }

    /// <summary>
    /// Creates and empty workspace without any items
    /// </summary>
    /// <returns></returns>
    public IEditorWorkspace CreateEmptyWorkspace()
    {
        // The new workspace is editable (INFO mode) but is not added to either cache, so
        // RefreshAllReferences and FinishLoading do not reach it.
        return CreateWorkspace(false);
    }

    /// <summary>
    /// Creates an <see cref="EditorWorkspace"/> and assigns necessary services, also registers needed event-handlers
    /// </summary>
    /// <returns></returns>
    private EditorWorkspace CreateWorkspace(bool readOnly = false)
    {
        // A non-read-only workspace starts in INFO mode.
        var mode = readOnly ? CurrentEditorMode.READ_ONLY : CurrentEditorMode.INFO;

        var workspace = new EditorWorkspace(mode)
        {
            SearchService = _SearchService,
            SearchStatusService = _SearchStatusService,
            ControlMessenger = _Messenger,
            DialogService = _DialogService,
            Notifications = _CommunicationService.Notifications
        };
  
        RegisterWorkspaceEventHandler(workspace);

        return workspace;
    }

    private void CloseWorkspace(EditorWorkspace workspace)
    {
        // The handlers are detached first, so that events raised during clean-up do not reach this
        // service.
        UnregisterWorkspaceEventHandler(workspace);

        workspace.CleanUp();
    }

    private void RegisterWorkspaceEventHandler(EditorWorkspace workspace)
    {
        workspace.EditorModeChanged += Workspace_EditorModeChanged;
        workspace.IsBusy += Workspace_IsBusy;
        workspace.ItemCacheUpdated += Workspace_ItemCacheUpdated;
        workspace.OpenCacheAnalysisWindowRequest += Workspace_OpenCacheAnalysisWindowRequest;
    }

    private void UnregisterWorkspaceEventHandler(EditorWorkspace workspace)
    {
        workspace.EditorModeChanged -= Workspace_EditorModeChanged;
        workspace.IsBusy -= Workspace_IsBusy;
        workspace.ItemCacheUpdated -= Workspace_ItemCacheUpdated;
        workspace.OpenCacheAnalysisWindowRequest -= Workspace_OpenCacheAnalysisWindowRequest;
    }

    private void Workspace_OpenCacheAnalysisWindowRequest(object? sender, OpenCacheAnalysisWindowEventArgs e)
    {
        // Return if sender is not an IEditorWorkspace
        if (sender is not IEditorWorkspace workspace) return;

        // Return if editor workspace does not have an item cache
        if (workspace.EditorCache == null) return;

        // Send information to whomever it concerns
        _Messenger.Send<OpenCacheAnalysisWindowMessage>(new OpenCacheAnalysisWindowMessage(workspace.EditorCache));
    }

    private void Workspace_SearchHasBeenUpdated(object? sender, SearchHasBeenUpdatedEventArgs e)
    {
        TraceHelper.TraceTodo("In editor workspace service", nameof(Workspace_SearchHasBeenUpdated));
    }

    private void Workspace_ItemCacheUpdated(object? sender, EventArgs e)
    {
        _Messenger.Send<EditorItemCacheUpdatedMessage>(new EditorItemCacheUpdatedMessage());
    }

    private async Task Workspace_IsBusy(object? sender, BusyMessage message)
    {
        if (sender is not IEditorWorkspace workspace) return;

        // Messenger is the base-class property, which holds the same messenger passed to the
        // constructor.
        Messenger.Send<WorkspaceIsBusyMessage>(new WorkspaceIsBusyMessage(workspace, message.IsBusy, message.Message));

        // The handler's delegate returns a Task, so a completed task is awaited to keep that
        // signature with no real asynchronous work.
        await Task.CompletedTask;
    }

    private void Workspace_EditorModeChanged(object? sender, CurrentEditorMode e)
    {
        Trace.TraceInformation($"Workspace mode changed to {e}");
    }


    public EditorItemCache? GetGlobalItemCache()
    {
        var data = _CachedWorkspaceForGlobalConfiguration;
        if (data == null) return null;

        return data.EditorItemCache;
    }

    public EditorItemCache? GetItemCache(WorkspaceType type, EditorPage? page)
    {
        // The paged cache is read from the page itself, not from _CachedWorkspaces; the global one
        // is null until a global workspace has loaded.
        if (type == WorkspaceType.GlobalConfiguration) return GetGlobalItemCache();
        else return page?.LoadedCache;
    }

    public EditorItemCache? GetItemCache(EditorPageWrapper wrapper)
    {
        if (wrapper.WorkspaceType == WorkspaceType.GlobalConfiguration) return GetGlobalItemCache();
        else return wrapper.Page?.LoadedCache;
    }

    /// <summary>
    /// A linear search by workspace reference; null means the workspace is not a cached paged one.
    /// </summary>
    private EditorPage? FindPageForWorkspace(IEditorWorkspace workspace)
    {
        foreach (var (page, data) in _CachedWorkspaces)
        {
            if (workspace == data.Workspace) return page;
        }

        return null;
    }

    private string GetWorkspaceInfo(IEditorWorkspace workspace)
    {
        var isGlobal = workspace.IsGlobalWorkspace;

        // For example, a cached paged workspace whose page header is Main yields "Paged workspace:
        // Main"; an uncached paged one yields just "Paged workspace".
        string workspaceInfo = isGlobal ? "Global workspace" : "Paged workspace";

        if(!isGlobal)
        {
            EditorPage? page = FindPageForWorkspace(workspace);
            if (page != null)
            {
                workspaceInfo += $": {page.PageHeader}";
            }
        }

        return workspaceInfo;
    }
}
