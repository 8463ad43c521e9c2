/*
 * Keeps four views of one diagram in step: the ContentGrid children, _EditorItemLines (each IO
 * container mapped to the lines touching it), _LineDictionary (connection paired with line, looked
 * up from either side) and the editor cache. Adding or removing an item subscribes or unsubscribes
 * its drag, mouse and IO handlers. Connections go through TryAddConnection, which writes to the
 * cache before drawing, and RemoveConnection undoes every registration. During a drag, positions
 * change only in the margins and are written to the cache on completion. GenerateWorkspaceItems
 * must run before GenerateIOConnections, because connection containers are looked up among the
 * grid's children.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using CommunityToolkit.Mvvm.Messaging;
using OneOf;
using OneOf.Types;
using PelroVan.WPF.Models;
using PelroVan.WPF.MacroEditorV2.Controls.Information;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Controls.Lines;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Extensions;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Pathfinding;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Services.Notifications;
using Simon_MobileAppWebsocketVBHandler;

namespace PelroVan.WPF.MacroEditorV2.Controls;

/// <summary>
/// The members of the workspace the other parts call: loading items and connections from an editor cache,
/// adding/removing items and lines, dragging, copy/paste, erasing, snapping, content size, path finding raster,
/// search highlighting and the template parts.
/// </summary>
public partial class EditorWorkspace
{
    #region template parts and brushes

    /// <summary>
    /// nameof keeps each constant equal to its identifier, so these strings must match the element
    /// names in the control template.
    /// </summary>
    private const string PART_ContentGridParent = nameof(PART_ContentGridParent);
    private const string PART_DimensionButton = nameof(PART_DimensionButton);
    private const string PART_ItemDetailFlyout = nameof(PART_ItemDetailFlyout);
    private const string PART_PathFindingRasterGrid = nameof(PART_PathFindingRasterGrid);
    private const string PART_RasterGrid = nameof(PART_RasterGrid);
    private const string PART_SettingsFlyout = nameof(PART_SettingsFlyout);
    private const string PART_ZoomAndPanControl = nameof(PART_ZoomAndPanControl);
    private const string PART_UpdatePathFindingRasterButton = nameof(PART_UpdatePathFindingRasterButton);
    private const string PART_RemovePathFindingRasterButton = nameof(PART_RemovePathFindingRasterButton);

    /// <summary>
    /// Fill of the multi-selection rectangle
    /// </summary>
    private static readonly Brush SelectionBackgroundBrush = new SolidColorBrush(Color.FromArgb(50, 30, 144, 255));

    /// <summary>
    /// Margin added around the items when the content grows with them
    /// </summary>
    private const double _ContentExpansionMargin = 500d;

    #endregion

    #region properties

    /// <summary>
    /// When this is null, the confirmation questions for deleting items, deleting connections and
    /// replacing a connection are skipped and the action goes ahead without asking.
    /// </summary>
    public ISimonDialogService DialogService
    {
        get => (ISimonDialogService)GetValue(DialogServiceProperty);
        set => SetValue(DialogServiceProperty, value);
    }

    public INotificationManagerService Notifications
    {
        get => (INotificationManagerService)GetValue(NotificationsProperty);
        set => SetValue(NotificationsProperty, value);
    }

    public bool ShowDebugMenus
    {
        get => (bool)GetValue(ShowDebugMenusProperty);
        set => SetValue(ShowDebugMenusProperty, value);
    }

    /// <summary>
    /// The SiMon cache the items of this workspace were generated from
    /// </summary>
    public clsCacheBase? SiMonCache { get; private set; }

    /// <summary>
    /// The editor cache of this workspace (items, IOs, connections)
    /// </summary>
    public EditorItemCache EditorCache => _EditorItemCache;

    public bool IsGlobalWorkspace { get; set; }

    /// <summary>
    /// Collapsed rather than Hidden, so the test grid takes no layout space while it is off.
    /// </summary>
    private static void ShowDebugMenusPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is not EditorWorkspace workspace) return;
        bool show = (bool)e.NewValue;
        workspace.TestGrid.Visibility = show ? Visibility.Visible : Visibility.Collapsed;
        workspace.TraceMessage($"Debug menus {(show ? "shown" : "hidden")}");
    }

    #endregion

    #region messages, toasts, activity

    /// <summary>
    /// Only Error and Warning have their own trace level. Every other priority, including Trace and
    /// Default, is written as information.
    /// </summary>
    private void TraceMessage(string message, MessagePriority priority = MessagePriority.Trace)
    {
        switch (priority)
        {
            case MessagePriority.Error:
                Trace.TraceError(message);
                break;
            case MessagePriority.Warning:
                Trace.TraceWarning(message);
                break;
            default:
                Trace.TraceInformation(message);
                break;
        }
    }

    /// <summary>
    /// Always traces. The activity log entry is added only when a messenger is set.
    /// </summary>
    private void SendActivity(string message, MessagePriority priority = MessagePriority.Default)
    {
        TraceMessage(message, priority);
        ControlMessenger?.AddToActivityLog(message, priority);
    }

    /// <summary>
    /// Shows the message in the workspace's toast for a few seconds
    /// </summary>
    private async void ShowToast(string message)
    {
        ToastMessage = message;
        IsToastVisible = true;
        await Task.Delay(3000);
        // The toast is hidden only if no newer message replaced it meanwhile. For example, toast A
        // shown at 0 s and toast B at 2 s: A's timer at 3 s sees B's text and leaves it visible,
        // and B's timer hides it at 5 s.
        if (ToastMessage == message) IsToastVisible = false;
    }

    /// <summary>
    /// Tells the owner (the workspace service) that a longer operation starts or ends
    /// </summary>
    private async Task SetBusy(bool isBusy, string message = "")
    {
        // The local busy state is set first, so bindings update even when no IsBusy handler is
        // attached. Awaiting the handler lets the owner react before the operation continues.
        IsCurrentlyBusy = isBusy;
        CurrentlyBusyMessage = message;
        if (IsBusy != null) await IsBusy(this, new BusyMessage(isBusy, message));
    }

    private void TraceCurrentSelection()
    {
        TraceMessage($"{_CurrentlySelectedItems.Count} items selected: {string.Join(", ", _CurrentlySelectedItems.Keys.Select(x => x.ListName))}");
    }

    /// <summary>
    /// Uses the overload that passes the workspace in as r, so the handlers do not capture this.
    /// Nothing is registered while ControlMessenger is null, so the messenger has to be set before
    /// this runs. CleanUp removes all of these registrations.
    /// </summary>
    private void RegisterMessageHandler()
    {
        IMessenger? messenger = ControlMessenger;
        if (messenger == null) return;
        messenger.Register<EditorWorkspace, SetConnectionItemMacroReferenceMessage>(this, (r, m) => r.SetConnectionReferences(m.TriggerMacros));
        messenger.Register<EditorWorkspace, SetMacroItemReferencesMessage>(this, (r, m) => r.SetItemReferences());
        messenger.Register<EditorWorkspace, EditorPageSearchUpdateMessage>(this, async (r, m) => await r.UpdateSearch(m));
    }

    #endregion

    #region loading

    /// <summary>
    /// The cache is swapped first, so ContentUpdated is moved from the old cache to the new one
    /// before its items are built.
    /// </summary>
    public async Task<List<IEditorWorkspaceItem>> GenerateWorkspaceItems(EditorItemCache editorCache, clsCacheBase simonCache,
        IWebsocket socket, IEditorMacroSNameGenerator macroSNameGenerator, ILogger? logger = null, IProgress<clsDateString>? progress = null)
    {
        SetEditorItemCache(editorCache);
        SiMonCache = simonCache;

        // Items generated for a READ_ONLY workspace are built read-only by the cache.
        bool isReadOnly = CurrentMode == CurrentEditorMode.READ_ONLY;
        List<(EditorWorkspaceItem, Point)> items = await editorCache.GenerateWorkspaceItems(simonCache, socket, ControlMessenger, macroSNameGenerator, logger, progress, isReadOnly);
        List<IEditorWorkspaceItem> result = [];
        foreach ((EditorWorkspaceItem item, Point position) in items)
        {
            // Positions come from the cache and are kept exactly. The flags turn off mouse
            // centering, content expansion, re-adding to the cache, snapping, search refresh and
            // search grid rebuild for each item, because the content is expanded once after the
            // loop.
            AddWorkspaceItem(item, position.ToPoint2D(), false, false, false, false, false, false);
            result.Add(item);
        }

        ExpandContent();
        return result;
    }

    public async Task GenerateIOConnections(EditorItemCache editorCache, List<DataKonfigTriggerMacro> triggerMacros,
        ILogger? logger = null, IProgress<clsDateString>? progress = null)
    {
        // Lines need the items laid out to find their connector points
        UpdateLayout();
        // Containers with a null ID are skipped. When two containers share an ID, the first one in
        // child order is used.
        Dictionary<string, IIOElementContainer> containers = ContentGrid.Children.OfType<IIOElementContainer>()
            .Where(x => x.ID != null)
            .GroupBy(x => x.ID)
            .ToDictionary(x => x.Key, x => x.First());

        List<IOConnection> connections = editorCache.GenerateIOConnections(containers, logger, progress);
        foreach (IOConnection connection in connections)
        {
            // A connection already present as a key of _LineDictionary gets no second line, so
            // running this twice does not draw duplicates.
            if (_LineDictionary.TryGetValueByKey1(connection, out _)) continue;
            AddLine(connection);
        }

        SetConnectionReferences(triggerMacros);
        await Task.CompletedTask;
    }

    /// <summary>
    /// Item references are set before connection references. Both return early when SiMonCache is
    /// not set.
    /// </summary>
    public void SetReferences(List<DataKonfigTriggerMacro> triggerMacros)
    {
        SetItemReferences();
        SetConnectionReferences(triggerMacros);
    }

    /// <summary>
    /// Points the macro items at their macro instances and the data points of their outputs in the SiMon cache
    /// </summary>
    public void SetItemReferences()
    {
        if (SiMonCache is not clsCacheBase cache) return;
        foreach (MacroItemBase macroItem in ContentGrid.Children.OfType<MacroItemBase>())
        {
            macroItem.SetMacroItemReference(cache);
            macroItem.SetDKReferencesForOutputs(cache);
        }
    }

    /// <summary>
    /// Lines that stand for a trigger macro (data point to data point) show that macro's activity
    /// </summary>
    public void SetConnectionReferences(List<DataKonfigTriggerMacro> triggerMacros)
    {
        // A null triggerMacros list, like a missing SiMon cache, leaves every line unchanged.
        if (SiMonCache is not clsCacheBase cache || triggerMacros == null) return;
        foreach ((IOConnection connection, EditorLine line) in _LineDictionary)
        {
            DataKonfigTriggerMacro? triggerMacro = triggerMacros.FirstOrDefault(x => x.ConnectionID == connection.ID);
            // Every line is assigned again. A line without a trigger macro for its connection ID,
            // or whose macro name is not in CachedMacros, gets null, which clears an earlier
            // reference.
            line.MacroInstance = triggerMacro == null ? null : cache.CachedMacros.FirstOrDefault(x => x.sName == triggerMacro.MacroName);
        }
    }

    /// <summary>
    /// The handler is taken off the old cache before the swap. Otherwise the old cache would keep
    /// raising ContentUpdated into this workspace.
    /// </summary>
    private void SetEditorItemCache(EditorItemCache editorCache)
    {
        _EditorItemCache.ContentUpdated -= EditorItemCache_ContentUpdated;
        _EditorItemCache = editorCache;
        _EditorItemCache.ContentUpdated += EditorItemCache_ContentUpdated;
    }

    /// <summary>
    /// Checks on a timer whether the visible area changed and tells the custom visualisation items whether they are in view
    /// </summary>
    private void EnableDynamicLoading()
    {
        // The visibility pass runs at most once per 250 ms. Many adds and moves between ticks only
        // set the flag, and they are handled together on the next tick.
        _LoadTimer.Interval = TimeSpan.FromMilliseconds(250);
        _LoadTimer.Tick += LoadTimer_Tick;
        _LoadTimer.Start();
    }

    private void TryEnableUpdate()
    {
        _UpdateOnNextTick = true;
    }

    private void LoadTimer_Tick(object? sender, EventArgs e)
    {
        if (!_UpdateOnNextTick) return;
        // Wait(0) never blocks: a tick that finds a pass still running returns at once. The flag
        // is cleared only after the semaphore is taken, so a skipped tick leaves it set and the
        // next tick tries again.
        if (!_UpdateOnTickSemaphore.Wait(0)) return;
        try
        {
            _UpdateOnNextTick = false;
            // ContentViewportWidth and ContentViewportHeight are NaN before the viewport is
            // measured. In that case every custom visualisation item counts as in view.
            bool viewportKnown = !double.IsNaN(ContentViewportWidth) && !double.IsNaN(ContentViewportHeight);
            Rect visibleArea = viewportKnown ? new Rect(ContentOffsetX, ContentOffsetY, ContentViewportWidth, ContentViewportHeight) : Rect.Empty;
            foreach (CustomVisuMacroItem item in ContentGrid.Children.OfType<CustomVisuMacroItem>())
            {
                item.IsInView = !viewportKnown || visibleArea.IntersectsWith(GetRect(item));
            }
        }
        finally
        {
            _UpdateOnTickSemaphore.Release();
        }
    }

    /// <summary>
    /// Order matters: the timer and message handlers stop first, lines are removed while
    /// _EditorItemLines still exists, and then items are cleaned and taken out of the grid. Lines
    /// and items are removed only from the workspace, never from the editor cache.
    /// </summary>
    public void CleanUp()
    {
        _LoadTimer.Stop();
        _LoadTimer.Tick -= LoadTimer_Tick;
        ControlMessenger?.UnregisterAll(this);
        _EditorItemCache.ContentUpdated -= EditorItemCache_ContentUpdated;

        // The snapshot is needed because RemoveConnection deletes from _LineDictionary during the
        // loop.
        foreach (EditorLine line in _LineDictionary.Key2s.ToList())
            RemoveConnection(line, false);

        foreach (EditorWorkspaceItem item in ContentGrid.Children.OfType<EditorWorkspaceItem>().ToList())
        {
            if (item is ICleanUp cleanUp) cleanUp.CleanUp();
            ContentGrid.Children.Remove(item);
        }

        _EditorItemLines.Clear();
        _CurrentlySelectedItems.Clear();
        _CurrentSearchResults.Clear();
    }

    #endregion

    #region items

    /// <summary>
    /// Items that are not an EditorWorkspaceItem are ignored without a message.
    /// </summary>
    public void AddWorkspaceItem(IEditorWorkspaceItem item, Point2D? presetPosition = null, bool centerItemAroundMouse = true,
        bool expandContent = false, bool addToCache = true, bool enableSnapping = true, bool updateSearch = true,
        bool updateSearchGridForPathFinding = true)
    {
        if (item is not EditorWorkspaceItem workspaceItem) return;

        // With Left/Top alignment, Margin.Left and Margin.Top act as the absolute position in the
        // grid. Every position in this file is read and written through the margin.
        workspaceItem.HorizontalAlignment = HorizontalAlignment.Left;
        workspaceItem.VerticalAlignment = VerticalAlignment.Top;
        // An item that already has a messenger keeps it.
        workspaceItem.ControlMessenger ??= ControlMessenger;
        ContentGrid.Children.Add(workspaceItem);

        AddDraggableItemHandler(workspaceItem);
        if (workspaceItem is IIOElementContainer container)
        {
            container.IOElementSelected += IOElementHolder_IOElementSelected;
            container.IOElementMouseEnter += IOElementHolder_IOElementMouseEnter;
            container.IOElementMouseLeave += IOElementHolder_IOElementMouseLeave;
            // Each container gets an empty line list so later lookups find an entry. An existing
            // list is kept together with its lines.
            if (!_EditorItemLines.ContainsKey(container)) _EditorItemLines.Add(container, []);
        }

        if (workspaceItem is DataKonfigItem dataKonfigItem)
            dataKonfigItem.InspectDatakonfigChanges += InspectDKChangesItem_InspectDatakonfigChanges;

        // Without a preset position, the mouse position relative to ContentGrid is used.
        Point position = presetPosition?.ToPoint() ?? Mouse.GetPosition(ContentGrid);
        position = UpdateItemPosition(workspaceItem, position, centerItemAroundMouse, enableSnapping);

        // The position returned by UpdateItemPosition, after centering and snapping, is the one
        // stored in the cache.
        if (addToCache)
            EditorCache.AddWorkspaceItem(workspaceItem, position);

        if (expandContent) ExpandContent();
        // The search grid is only rebuilt in path-finding modes, because straight lines never read
        // it.
        if (updateSearchGridForPathFinding && PathMode != PathMode.StraightLines) CurrentSearchGrid = GetSearchGrid(false, false);
        // The discard starts the search refresh without awaiting it.
        if (updateSearch) _ = UpdateSearch(null);
        TryEnableUpdate();
    }

    /// <summary>
    /// Removes the items (with their lines) from the workspace and, if asked, from the editor cache
    /// </summary>
    private void RemoveItems(IEnumerable<EditorWorkspaceItem> items, bool removeFromCache = true)
    {
        // The snapshot is needed because callers pass _CurrentlySelectedItems.Keys, which this
        // loop edits.
        foreach (EditorWorkspaceItem item in items.ToList())
        {
            if (item is IIOElementContainer container)
            {
                if (_EditorItemLines.TryGetValue(container, out List<EditorLine>? lines))
                {
                    // The list is copied because RemoveConnection removes each line from this very
                    // list. removeFromCache is passed on, so the lines leave the cache whenever
                    // the item does.
                    foreach (EditorLine line in lines.ToList()) RemoveConnection(line, removeFromCache);
                }
                _EditorItemLines.Remove(container);
                container.IOElementSelected -= IOElementHolder_IOElementSelected;
                container.IOElementMouseEnter -= IOElementHolder_IOElementMouseEnter;
                container.IOElementMouseLeave -= IOElementHolder_IOElementMouseLeave;
            }

            RemoveDraggableItemHandler(item);
            if (removeFromCache) EditorCache.RemoveWorkspaceItem(item);
            ContentGrid.Children.Remove(item);
            _CurrentlySelectedItems.Remove(item);
            // CleanUp runs only after the item is out of the grid and the selection.
            if (item is ICleanUp cleanUp) cleanUp.CleanUp();
        }

        CurrentlySelectedItemCount = _CurrentlySelectedItems.Count;
    }

    /// <summary>
    /// Always removes the items from the cache as well, then clears the selection and refreshes the
    /// search, so search results no longer hold removed items.
    /// </summary>
    public async Task RemoveSelectedItems()
    {
        RemoveItems(_CurrentlySelectedItems.Keys);
        ClearSelectedItems(true);
        await UpdateSearch(null);
    }

    /// <summary>
    /// Deletes the selected items and their connections after the user confirmed it
    /// </summary>
    private async Task DeleteSelectedItems()
    {
        if (_CurrentlySelectedItems.Count == 0) return;
        if (CurrentMode is CurrentEditorMode.ViewOnly or CurrentEditorMode.READ_ONLY) return;

        // Unless the confirmation is hidden or there is no dialog service, only Yes continues. No
        // and Cancel both abort.
        if (!MacroEditorDefaults.HideMacroEditorItemDeletionConfirmation && DialogService != null)
        {
            YesNoCancelDialogResult answer = await AskUserForItemDeletionConfirmation();
            if (answer != YesNoCancelDialogResult.Yes) return;
        }

        // Logged before removal because the count is read from the selection, which removal
        // empties.
        SendActivity($"{_CurrentlySelectedItems.Count} items removed from workspace");
        await RemoveSelectedItems();
    }

    public void BringInDefaultPosition()
    {
        ContentScale = 1;
        ContentOffsetX = 0;
        ContentOffsetY = 0;
    }

    /// <summary>
    /// Centers the item's coordinates in the viewport, clamped at 0. For example, an item at (1500,
    /// 900) in an 800×600 viewport gives offsets (1100, 600), while an item at (300, 200) gives (0,
    /// 0). With an unmeasured viewport the item ends up at the top-left corner.
    /// </summary>
    public void BringIntoView(IPlaceableEditorItem placeable)
    {
        Point position = placeable.Coordinates.ToPoint();
        double halfWidth = double.IsNaN(ContentViewportWidth) ? 0 : ContentViewportWidth / 2;
        double halfHeight = double.IsNaN(ContentViewportHeight) ? 0 : ContentViewportHeight / 2;
        ContentOffsetX = Math.Max(0, position.X - halfWidth);
        ContentOffsetY = Math.Max(0, position.Y - halfHeight);
    }

    private void InspectDKChangesItem_InspectDatakonfigChanges(object sender, InspectDatakonfigChangesEventArgs e)
    {
        // A separate window message is sent for each data point, each with a one-element list.
        foreach (clsDataKonfig dataKonfig in e.DataKonfigs)
            ControlMessenger?.Send(new OpenChangeDataKonfigValueWindowMessage(SiMonCache, [dataKonfig]));
    }

    #endregion

    #region dragging and moving

    /// <summary>
    /// The counterpart to RemoveDraggableItemHandler. Each handler added here must also be removed
    /// there, or a removed item keeps references to this workspace's handlers.
    /// </summary>
    private void AddDraggableItemHandler(EditorWorkspaceItem item)
    {
        item.DragStarted += Item_DragStarted;
        item.DragDelta += Item_DragDelta;
        item.DragCompleted += Item_DragCompleted;
        item.ContainerMouseDown += Item_ContainerMouseDown;
        item.ContainerMouseDoubleClick += Item_ContainerMouseDoubleClick;
    }

    private void RemoveDraggableItemHandler(EditorWorkspaceItem item)
    {
        item.DragStarted -= Item_DragStarted;
        item.DragDelta -= Item_DragDelta;
        item.DragCompleted -= Item_DragCompleted;
        item.ContainerMouseDown -= Item_ContainerMouseDown;
        item.ContainerMouseDoubleClick -= Item_ContainerMouseDoubleClick;
    }

    private void Item_ContainerMouseDown(object sender, MouseButtonEventArgs e)
    {
        // The selection border is ignored, as are the erasing, view-only and read-only modes.
        if (sender is not EditorWorkspaceItem item || item is SelectionBorderItem) return;
        if (CurrentMode is CurrentEditorMode.Erasing or CurrentEditorMode.ViewOnly or CurrentEditorMode.READ_ONLY) return;

        // Ctrl toggles the clicked item in or out of the selection. A plain click on an unselected
        // item replaces the selection. A plain click on an item that is already selected keeps the
        // whole selection, so a following drag moves every selected item.
        if (WPF.Business.HotkeyHelper.CtrlPressed())
        {
            if (_CurrentlySelectedItems.ContainsKey(item))
            {
                item.SetStatus(EditorItemStatus.Idle);
                _CurrentlySelectedItems.Remove(item);
                CurrentlySelectedItemCount = _CurrentlySelectedItems.Count;
                ShowSelectionBorder = CurrentlySelectedItemCount > 0;
                // After a Ctrl deselection the border is hidden when nothing is left, and
                // otherwise shrunk to the remaining items.
                if (ShowSelectionBorder) UpdateSelectionBorderDimensions();
            }
            else SelectItems(item);
        }
        else if (!_CurrentlySelectedItems.ContainsKey(item))
        {
            ClearSelectedItems();
            SelectItems(item);
        }

        FindAndUpdateFullLinesInSelection();
        SkipNextMouseUp();
    }

    private async void Item_ContainerMouseDoubleClick(object sender, EventArgs e)
    {
        // The selection border has no settings of its own, so double-clicking it opens nothing.
        if (sender is EditorWorkspaceItem item and not SelectionBorderItem)
            await ShowItemSettingsInFlyout(item);
    }

    private void Item_DragStarted(object sender, DragStartedEventArgs e)
    {
        if (sender is not EditorWorkspaceItem item) return;
        if (CurrentMode is CurrentEditorMode.ViewOnly or CurrentEditorMode.READ_ONLY) return;

        // Dragging an unselected item makes it the only selection. Dragging the selection border
        // keeps the current selection.
        if (item is not SelectionBorderItem && !_CurrentlySelectedItems.ContainsKey(item))
        {
            ClearSelectedItems();
            SelectItems(item);
        }

        CurrentAction = item is SelectionBorderItem ? CurrentEditorAction.DragSelection : CurrentEditorAction.DragItem;
        // Reset here so that a click without movement neither snaps the items nor writes their
        // positions.
        _AtLeastOneDraggingMovement = false;
        _DraggingStartPoint = Mouse.GetPosition(ContentGrid);

        // Collects the lines of all selected containers once, without duplicates. A line between
        // two selected items appears in both containers' lists but is added only once, and each
        // drag delta then redraws only these lines.
        _LinesRelevantForDragging.Clear();
        foreach (IIOElementContainer container in _CurrentlySelectedItems.Keys.OfType<IIOElementContainer>())
        {
            if (_EditorItemLines.TryGetValue(container, out List<EditorLine>? lines))
                _LinesRelevantForDragging.AddRange(lines.Except(_LinesRelevantForDragging));
        }
    }

    private void Item_DragDelta(object sender, DragDeltaEventArgs e)
    {
        if (CurrentAction is not (CurrentEditorAction.DragItem or CurrentEditorAction.DragSelection)) return;

        _AtLeastOneDraggingMovement = true;
        // Positions are not written to the cache during the drag. That happens once, in
        // Item_DragCompleted.
        MoveSelectedItems(e.HorizontalChange, e.VerticalChange, false);
    }

    private void Item_DragCompleted(object sender, DragCompletedEventArgs e)
    {
        if (CurrentAction is not (CurrentEditorAction.DragItem or CurrentEditorAction.DragSelection)) return;

        if (_AtLeastOneDraggingMovement)
        {
            // Holding Shift places the items exactly where they were dropped.
            bool snap = EnableSnapping && !WPF.Business.HotkeyHelper.ShiftPressed();
            foreach (EditorWorkspaceItem item in _CurrentlySelectedItems.Keys.ToList())
            {
                Point position = new(item.Margin.Left, item.Margin.Top);
                if (snap) position = GetSnappingPoint(position);
                item.Margin = new Thickness(position.X, position.Y, 0, 0);
                _CurrentlySelectedItems[item] = position;
                EditorCache.UpdateItemPosition(item, position);
            }

            ExpandContent();
            // Layout runs before the lines are updated, so the connector positions reflect the new
            // margins.
            UpdateLayout();
            UpdateLines();
            UpdateSelectionBorderDimensions();
            // The search grid is rebuilt from the new layout, so paths found later avoid the items
            // at their new places.
            if (PathMode != PathMode.StraightLines) CurrentSearchGrid = GetSearchGrid(false, false);
        }

        _LinesRelevantForDragging.Clear();
        _DraggingStartPoint = null;
        // Items that are still selected leave the workspace in MovingItems, ready for keyboard
        // moves.
        CurrentAction = _CurrentlySelectedItems.Count > 0 ? CurrentEditorAction.MovingItems : CurrentEditorAction.None;
        TryEnableUpdate();
    }

    /// <summary>
    /// Moves the selected items (and the selection border) by the given distance; positions are stored when asked
    /// </summary>
    private void MoveSelectedItems(double xChange, double yChange, bool storePositions)
    {
        foreach (EditorWorkspaceItem item in _CurrentlySelectedItems.Keys.ToList())
        {
            // Each item is clamped at 0 on its own. Moving items at x = 5 and x = 100 by −20 gives
            // 0 and 80, so the gap between them shrinks from 95 to 80.
            Point position = new(Math.Max(0, item.Margin.Left + xChange), Math.Max(0, item.Margin.Top + yChange));
            item.Margin = new Thickness(position.X, position.Y, 0, 0);
            _CurrentlySelectedItems[item] = position;
            if (storePositions) EditorCache.UpdateItemPosition(item, position);
        }

        UpdateSelectionBorderPositionRelative(xChange, yChange);
        UpdateLayout();
        // After a drag the set of lines is cleared, so keyboard moves pass null here and redraw
        // every line.
        UpdateLines(_LinesRelevantForDragging.Count > 0 ? _LinesRelevantForDragging : null);
    }

    private void MoveSelectedItemsWithKeyboard(Key key)
    {
        if (_CurrentlySelectedItems.Count == 0) return;
        if (CurrentMode is CurrentEditorMode.ViewOnly or CurrentEditorMode.READ_ONLY) return;

        // Shift moves by a single unit, otherwise by one raster cell
        double step = WPF.Business.HotkeyHelper.ShiftPressed() ? 1 : _RasterSize;
        (double x, double y) = key switch
        {
            Key.Up => (0d, -step),
            Key.Down => (0d, step),
            Key.Left => (-step, 0d),
            Key.Right => (step, 0d),
            _ => (0d, 0d)
        };

        // true writes the positions to the cache at once, because keyboard moves have no
        // completion event.
        MoveSelectedItems(x, y, true);
        ExpandContent();
        UpdateLines();
    }

    private void UpdateSelectionBorderDimensions()
    {
        if (_CurrentlySelectedItems.Count == 0)
        {
            ShowSelectionBorder = false;
            return;
        }

        // The border is the union of the selected items' rectangles, padded by 10 on each side.
        // For example, items spanning x 100 to 300 give a border at 90 that is 220 wide. Clamping
        // the left edge at 0 leaves the width unchanged.
        const double padding = 10;
        (Rect rect, _, _) = GetRectangleContainingItems(_CurrentlySelectedItems.Keys.ToList());
        _CurrentlySelectedItemsBorder.Margin = new Thickness(Math.Max(0, rect.X - padding), Math.Max(0, rect.Y - padding), 0, 0);
        _CurrentlySelectedItemsBorder.Width = rect.Width + 2 * padding;
        _CurrentlySelectedItemsBorder.Height = rect.Height + 2 * padding;
        ShowSelectionBorder = true;
    }

    private void UpdateSelectionBorderPositionRelative(double xOffset, double yOffset)
    {
        if (!ShowSelectionBorder) return;
        Thickness margin = _CurrentlySelectedItemsBorder.Margin;
        _CurrentlySelectedItemsBorder.Margin = new Thickness(Math.Max(0, margin.Left + xOffset), Math.Max(0, margin.Top + yOffset), 0, 0);
    }

    /// <summary>
    /// Lines whose both ends belong to selected items
    /// </summary>
    private void FindAndUpdateFullLinesInSelection()
    {
        // Rebuilt from scratch each time. Only lines whose both ends lie on selected items
        // qualify. Copy, connection deletion and line transformation act on this set.
        _FullItemLinesInSelection.Clear();
        foreach ((IOConnection connection, EditorLine line) in _LineDictionary)
        {
            if (connection.Input.IOParent is EditorWorkspaceItem inputParent
                && connection.Output.IOParent is EditorWorkspaceItem outputParent
                && _CurrentlySelectedItems.ContainsKey(inputParent)
                && _CurrentlySelectedItems.ContainsKey(outputParent))
                _FullItemLinesInSelection.Add(line);
        }
    }

    private async void BorderItem_RemoveElements(object? sender, RemoveSelectedElementsEventArgs e)
    {
        switch (e.Type)
        {
            case RemoveSelectedElementsType.All:
                await DeleteSelectedItems();
                break;
            case RemoveSelectedElementsType.Connections:
                FindAndUpdateFullLinesInSelection();
                if (_FullItemLinesInSelection.Count == 0) return;
                // The connections are deleted only on Yes, unless the confirmation is hidden or
                // there is no dialog service.
                if (!MacroEditorDefaults.HideMacroEditorAllConnectionsDeletionConfirmation && DialogService != null
                    && await AskUserForAllConnectionDeletionConfirmation() != YesNoCancelDialogResult.Yes) return;
                // Copied into a list of nullable lines, which is the type RemoveConnections takes,
                // so clearing the set afterwards is safe.
                RemoveConnections(_FullItemLinesInSelection.ToList<EditorLine?>());
                _FullItemLinesInSelection.Clear();
                break;
        }
    }

    private void BorderItem_TransformLines(object? sender, TransformLinesEventArgs e)
    {
        FindAndUpdateFullLinesInSelection();
        // AddLine chooses the line kind and the smart-lines binding only when it creates a line.
        // So each line is removed and built again after its connection's flag has been changed and
        // stored in the cache.
        bool useSmartLines = e.Mode == TransformLineMode.Smart;
        foreach (EditorLine line in _FullItemLinesInSelection.ToList())
        {
            if (!_LineDictionary.TryGetValueByKey2(line, out IOConnection? connection)) continue;
            connection.ExtendedConnectionData.UsesSmartLines = useSmartLines;
            EditorCache.AddOrUpdateExtendedConnectionData(connection, connection.ExtendedConnectionData);
            // false keeps the connection in the cache. Only its line is replaced.
            RemoveConnection(line, false);
            AddLine(connection);
        }
        // Run again because the set still held the line objects that were just replaced.
        FindAndUpdateFullLinesInSelection();
    }

    #endregion

    #region content size

    /// <summary>
    /// The rectangle around the items and, for items left of or above the origin, the (negative) offsets that move them back
    /// </summary>
    private (Rect contentRect, double xOffset, double yOffset) GetRectangleContainingItems(List<EditorWorkspaceItem> items)
    {
        // An empty list gives a zero rectangle at the origin with no offsets.
        if (items.Count == 0) return (new Rect(0, 0, 0, 0), 0, 0);

        // Starting from Rect.Empty lets the first Union take the item's own rectangle. A zero
        // rectangle at (0, 0) would stretch the result to the origin.
        Rect rect = Rect.Empty;
        foreach (EditorWorkspaceItem item in items) rect.Union(GetRect(item));

        // Only negative positions produce an offset. Items spanning x −50 to 150 give xOffset −50
        // and a rectangle from 0 to 200. A rectangle starting at a positive x keeps its place.
        double xOffset = Math.Min(0, rect.X);
        double yOffset = Math.Min(0, rect.Y);
        rect.Offset(-xOffset, -yOffset);
        return (rect, xOffset, yOffset);
    }

    private void ExpandContentDynamically(Rect contentRect)
    {
        // The content is sized to the farthest right and bottom edge plus 500, clamped to the
        // workspace limits. For example, a right edge at 1200 gives a width of 1700.
        ContentWidth = Math.Clamp(contentRect.Right + _ContentExpansionMargin, _MinWorkspaceWidth, _MaxWorkspaceWidth);
        ContentHeight = Math.Clamp(contentRect.Bottom + _ContentExpansionMargin, _MinWorkspaceHeight, _MaxWorkspaceHeight);
    }

    /// <summary>
    /// Grows the content in whole DIN A4 pages
    /// </summary>
    private void ExpandContentDynamicallyDinA4(Rect contentRect)
    {
        // Rounds up to whole pages. For a page width of 1000, a right edge of 1200 plus 500 gives
        // 1700, which becomes 2000.
        double width = Math.Ceiling((contentRect.Right + _ContentExpansionMargin) / _DinA4Width) * _DinA4Width;
        double height = Math.Ceiling((contentRect.Bottom + _ContentExpansionMargin) / _DinA4Height) * _DinA4Height;
        ContentWidth = Math.Clamp(width, _MinWorkspaceWidth, _MaxWorkspaceWidth);
        ContentHeight = Math.Clamp(height, _MinWorkspaceHeight, _MaxWorkspaceHeight);
    }

    private void ExpandContentToManualValues()
    {
        // The stored settings are used as they are and clamped the same way. Item positions play
        // no part here.
        ContentWidth = Math.Clamp(_CurrentWorkspaceSettings.DimensionWidth, _MinWorkspaceWidth, _MaxWorkspaceWidth);
        ContentHeight = Math.Clamp(_CurrentWorkspaceSettings.DimensionHeight, _MinWorkspaceHeight, _MaxWorkspaceHeight);
    }

    /// <summary>
    /// The nearest raster point
    /// </summary>
    private static Point GetSnappingPoint(Point position)
    {
        // Math.Round rounds midpoints to even. For a raster of 20, x = 47 gives 40, x = 51 gives
        // 60, and x = 50 (2.5 cells) gives 40.
        return new Point(Math.Round(position.X / _RasterSize) * _RasterSize, Math.Round(position.Y / _RasterSize) * _RasterSize);
    }

    public void DrawSnappingPreview(double width, double height, Point2D? position = null, bool adjustForZoom = false)
    {
        Point point = position?.ToPoint() ?? Mouse.GetPosition(ContentGrid);
        // Converts a point from view to content coordinates by dividing by the scale and adding
        // the offset. For example, (200, 100) at scale 2 with offset (50, 0) becomes (150, 50).
        if (adjustForZoom && ContentScale > 0)
            point = new Point(point.X / ContentScale + ContentOffsetX, point.Y / ContentScale + ContentOffsetY);
        if (EnableSnapping && !WPF.Business.HotkeyHelper.ShiftPressed()) point = GetSnappingPoint(point);

        // Only the preview border is placed. No item is added here.
        _CurrentPlacementPreviewBorder.Width = width;
        _CurrentPlacementPreviewBorder.Height = height;
        _CurrentPlacementPreviewBorder.HorizontalAlignment = HorizontalAlignment.Left;
        _CurrentPlacementPreviewBorder.VerticalAlignment = VerticalAlignment.Top;
        _CurrentPlacementPreviewBorder.Margin = new Thickness(point.X, point.Y, 0, 0);
        ShowSnappingPreview = true;
    }

    public void RemoveSnappingPreview()
    {
        ShowSnappingPreview = false;
    }

    #endregion

    #region connections and lines

    private List<Tuple<IOConnection, EditorLine?>> GetConnectionsIfExist(IOElement ioElement)
    {
        // Reference equality matches only connections to this exact element instance. Each line is
        // typed as nullable so the result can be passed to RemoveConnections.
        return _LineDictionary
            .Where(x => ReferenceEquals(x.Item1.Input, ioElement) || ReferenceEquals(x.Item1.Output, ioElement))
            .Select(x => Tuple.Create(x.Item1, (EditorLine?)x.Item2))
            .ToList();
    }

    /// <summary>
    /// Connects the two IO elements (an input takes one connection: an existing one is replaced after asking);
    /// T1 when nothing was connected
    /// </summary>
    private async Task<OneOf<IOConnection, Error<ErrorData>>> TryAddConnection(IOElement? first, IOElement second)
    {
        if (first == null) return pl("No first connector selected");
        // Each early return leaves the workspace and the cache untouched.
        if (CurrentMode is CurrentEditorMode.ViewOnly or CurrentEditorMode.READ_ONLY) return pl("Workspace is read only");

        var created = IOConnection.CreateConnection(first, second);
        // Only the T0 result of CreateConnection goes on. Its error detail is replaced by a
        // general message.
        if (!created.TryPickT0(out IOConnection? connection, out _)) return pl("Connection could not be created");
        if (_LineDictionary.TryGetValueByKey1(connection, out _)) return pl("Connection already exists");

        // Only the input side is checked: one output may feed many lines, but an input holds one
        // connection.
        List<Tuple<IOConnection, EditorLine?>> existing = GetConnectionsIfExist(connection.Input);
        if (existing.Count > 0)
        {
            if (!MacroEditorDefaults.HideMacroEditorConnectionDeletionConfirmation && DialogService != null)
            {
                // The No button has focus. Any answer other than Yes keeps the old connection and
                // adds nothing.
                YesNoCancelMessageResults answer = await DialogService.SendYesNoCancelRequest("Replace connection?",
                    "The input is already connected. Do you want to replace the existing connection?",
                    MacroEditorDefaults.MacroEditorConnectionDeletionDialogID, YesNoCancelDialogButtonFocus.Negative, true);
                if (answer.Result != YesNoCancelDialogResult.Yes) return pl("Existing connection kept");
            }
            // When the confirmation is hidden or there is no dialog service, the old connection is
            // replaced without asking.
            RemoveConnections(existing.ConvertAll(x => x.Item2));
        }

        // The new connection takes the workspace's current smart-lines setting. It is stored in
        // the cache, with its extended data, before its line is drawn.
        connection.ExtendedConnectionData.UsesSmartLines = UseSmartLines;
        EditorCache.AddConnection(connection);
        EditorCache.AddOrUpdateExtendedConnectionData(connection, connection.ExtendedConnectionData);
        AddLine(connection);
        SendActivity($"Connected {connection.Output.GetDisplayName()} with {connection.Input.GetDisplayName()}");
        return connection;
    }

    /// <summary>
    /// Creates the line of the connection (kind by path mode and smart-line setting) and registers it
    /// </summary>
    private EditorLine AddLine(IOConnection connection)
    {
        Point start = GetRelativePosition(connection.Output);
        Point end = GetRelativePosition(connection.Input);
        bool isReadOnly = CurrentMode == CurrentEditorMode.READ_ONLY;

        EditorLine line;
        // If no path is found, the connection falls back to a segmented straight line, so every
        // connection gets a line.
        if (PathMode != PathMode.StraightLines && TryFindPath(start, end, out PathGeometry? geometry))
        {
            PathFindingEditorLine pathLine = new();
            pathLine.UpdateLineCoordinates(start, end, geometry!);
            line = pathLine;
        }
        else
        {
            // The segment points are copied, so edits on the line reach the connection only
            // through PropertiesUpdated.
            StraightSegmentedEditorLine segmentedLine = new(start, end, connection.ExtendedConnectionData.SegmentPoints.ToList(), isReadOnly);
            // Only with the binding in place does the line follow the workspace's UseSmartLines
            // property while it changes.
            if (connection.ExtendedConnectionData.UsesSmartLines)
                segmentedLine.SetBinding(StraightSegmentedEditorLine.UseSmartLinesProperty, new Binding(nameof(UseSmartLines)) { Source = this });
            line = segmentedLine;
        }

        line.HorizontalAlignment = HorizontalAlignment.Left;
        line.VerticalAlignment = VerticalAlignment.Top;
        line.ControlMessenger = ControlMessenger;
        line.Close += OnInputLineRemove;
        line.PropertiesUpdated += Line_PropertiesUpdated;
        LineContainer.Children.Add(line);
        _LineDictionary.Add(connection, line);

        // The line is registered under both end containers, so it can be found from either item. A
        // null parent is skipped, and a missing list is created here.
        foreach (IIOElementContainer container in new[] { connection.Input.IOParent, connection.Output.IOParent })
        {
            if (container == null) continue;
            if (!_EditorItemLines.TryGetValue(container, out List<EditorLine>? lines))
                _EditorItemLines.Add(container, lines = []);
            lines.Add(line);
        }

        return line;
    }

    private void Line_PropertiesUpdated(object? sender, EditorPathPropertiesUpdatedEventArgs e)
    {
        // Events from lines that are no longer registered are ignored.
        if (sender is not EditorLine line || !_LineDictionary.TryGetValueByKey2(line, out IOConnection? connection)) return;
        // The segment list is cleared and refilled in place, then written to the cache together
        // with the smart-lines flag.
        connection.ExtendedConnectionData.SegmentPoints.Clear();
        connection.ExtendedConnectionData.SegmentPoints.AddRange(e.Properties.SegmentPoints);
        connection.ExtendedConnectionData.UsesSmartLines = e.Properties.UsesSmartLines;
        EditorCache.AddOrUpdateExtendedConnectionData(connection, connection.ExtendedConnectionData);
    }

    private bool TryFindPath(Point start, Point end, out PathGeometry? geometry)
    {
        geometry = null;
        // Uses the stored grid when there is one. Otherwise GetSearchGrid builds one and also
        // stores it.
        SearchGrid grid = CurrentSearchGrid ?? GetSearchGrid(false, false);
        PathFindingSettings settings = new()
        {
            Algorithm = PathMode == PathMode.PathFinding_AStar4D ? PathFindingAlgorithm.AStar4D : PathFindingAlgorithm.AStar8D
        };
        SearchResult result = PathFindingFacade.SearchPath(grid, start.ToCoordinate2D(), end.ToCoordinate2D(), settings);
        // When no path is found, the result is false and geometry stays null.
        if (!result.TryPickT0(out Success<List<Coordinate2D>> path, out _)) return false;
        geometry = PathFindingFacade.CreatePathGeometry(path.Value, start, end);
        return true;
    }

    /// <summary>
    /// Removes the line and its connection from the workspace and, if asked, from the editor cache
    /// </summary>
    private void RemoveConnection(EditorLine? line, bool removeFromCache)
    {
        // Null is accepted, so lists from GetConnectionsIfExist can be passed in as they are.
        if (line == null) return;
        // Both Close handlers are removed. Removing a handler that was never added does nothing.
        line.Close -= OnInputLineRemove;
        line.Close -= OnOutputLineRemove;
        line.PropertiesUpdated -= Line_PropertiesUpdated;
        if (line is StraightSegmentedEditorLine segmentedLine)
            BindingOperations.ClearBinding(segmentedLine, StraightSegmentedEditorLine.UseSmartLinesProperty);
        LineContainer.Children.Remove(line);

        // The line is taken out of every container list, the drag and selection sets, and the
        // selected and hovered fields, so no reference to it remains.
        foreach (List<EditorLine> lines in _EditorItemLines.Values) lines.Remove(line);
        _LinesRelevantForDragging.Remove(line);
        _FullItemLinesInSelection.Remove(line);
        if (ReferenceEquals(_SelectedLine, line)) _SelectedLine = null;
        if (ReferenceEquals(_HoveredLine, line)) _HoveredLine = null;

        // A line that is not registered is still removed from the display. Only the dictionary and
        // cache steps are skipped.
        if (!_LineDictionary.TryGetValueByKey2(line, out IOConnection? connection)) return;
        _LineDictionary.RemoveByKey2(line);
        if (removeFromCache) EditorCache.RemoveConnection(connection);
    }

    private void RemoveConnections(List<EditorLine?> lines)
    {
        foreach (EditorLine? line in lines) RemoveConnection(line, true);
    }

    /// <summary>
    /// Moves the lines (all, or the given ones) to the current connector positions
    /// </summary>
    private void UpdateLines(IEnumerable<EditorLine>? linesToUpdate = null)
    {
        // A HashSet makes each membership check constant time. Without a filter, every line is
        // updated.
        HashSet<EditorLine>? filter = linesToUpdate?.ToHashSet();
        foreach ((IOConnection connection, EditorLine line) in _LineDictionary.ToList())
        {
            if (filter != null && !filter.Contains(line)) continue;
            Point start = GetRelativePosition(connection.Output);
            Point end = GetRelativePosition(connection.Input);
            switch (line)
            {
                case StraightSegmentedEditorLine segmentedLine:
                    segmentedLine.UpdateLineCoordinates(start, end);
                    break;
                case SmartEditorLine smartLine:
                    smartLine.UpdateLineCoordinates(start, end);
                    break;
                case StraightEditorLine straightLine:
                    straightLine.UpdateLineCoordinates(start, end);
                    break;
                case PathFindingEditorLine pathLine:
                    // A path line keeps its old geometry when no new path is found.
                    if (TryFindPath(start, end, out PathGeometry? geometry)) pathLine.UpdateLineCoordinates(start, end, geometry!);
                    break;
            }
        }
    }

    /// <summary>
    /// Builds every line again (after the path mode changed)
    /// </summary>
    private async Task ReplaceLines()
    {
        // The connections are captured first, because removing the lines empties the dictionary.
        // The cache is not touched, and AddLine picks the line kind for the current path mode.
        List<IOConnection> connections = _LineDictionary.Key1s.ToList();
        foreach (EditorLine line in _LineDictionary.Key2s.ToList()) RemoveConnection(line, false);
        foreach (IOConnection connection in connections) AddLine(connection);
        await Task.CompletedTask;
    }

    #endregion

    #region eraser

    /// <summary>
    /// Removes every line under the eraser
    /// </summary>
    private async Task Erase()
    {
        Point center = Mouse.GetPosition(ContentGrid);
        // A line counts as hit if it touches the circle around the mouse (radius half the eraser
        // diameter) or passes through its center. Erased lines are removed from the cache too,
        // with one activity entry each.
        CircleCollider collider = new(center, CurrentEraserDiameter / 2);
        foreach (EditorLine line in _LineDictionary.Key2s.ToList())
        {
            if (!line.IsHitByCircle(collider) && !line.IsHitByPoint(center)) continue;
            RemoveConnection(line, true);
            SendActivity("Connection erased");
        }
        await Task.CompletedTask;
    }

    #endregion

    #region clipboard

    private bool AttemptCopySelectionIntoClipboard(bool cut)
    {
        // Returns false without touching the clipboard when nothing is selected.
        if (_CurrentlySelectedItems.Count == 0) return false;

        List<EditorWorkspaceItem> items = _CurrentlySelectedItems.Keys.ToList();
        // The clipboard holds references to the selected items themselves, plus the cut flag, the
        // selection's coordinates as copy location, and the source workspace. Paste uses the
        // source workspace to remove the originals after a cut.
        _ClipboardProvider.ClearClipboardCollection();
        _ClipboardProvider.ClearClipboardConnections();
        _ClipboardProvider.AddToClipboardCollection(items);
        _ClipboardProvider.SetCutInsteadOfCopy(cut);
        _ClipboardProvider.SetCopyLocation(GetSelectionCoordinates());
        _ClipboardProvider.SetClipboardCutWorkspace(this);

        FindAndUpdateFullLinesInSelection();
        foreach (EditorLine line in _FullItemLinesInSelection)
        {
            if (!_LineDictionary.TryGetValueByKey2(line, out IOConnection? connection)) continue;
            // Connections are stored by the input's index among its parent's inputs and the
            // output's index among its parent's outputs, so they can be rebuilt between the pasted
            // copies. IndexOf returns −1 for an element it does not find, and paste skips that
            // connection.
            int inputIndex = connection.Input.IOParent.GetInputs().IndexOf(connection.Input);
            int outputIndex = connection.Output.IOParent.GetOutputs().IndexOf(connection.Output);
            _ClipboardProvider.AddToClipboardConnections(new ConnectionToRestore(connection, inputIndex, outputIndex));
        }

        ShowToast($"{items.Count} items {(cut ? "cut" : "copied")}");
        return true;
    }

    /// <summary>
    /// Adds copies of the clipboard items at the mouse (with Shift: at their old place) and the connections between them
    /// </summary>
    private async Task<bool> AttemptPastingClipboard(bool shiftPressed)
    {
        List<EditorWorkspaceItem> items = _ClipboardProvider.GetClipboardCollection();
        if (items.Count == 0) return false;
        if (CurrentMode is CurrentEditorMode.ViewOnly or CurrentEditorMode.READ_ONLY) return false;

        await SetBusy(true, $"Pasting {items.Count} items");
        Point copyLocation = _ClipboardProvider.GetCopyLocation();
        Point target = shiftPressed ? copyLocation : Mouse.GetPosition(ContentGrid);
        Dictionary<EditorWorkspaceItem, EditorWorkspaceItem> copies = [];
        foreach (EditorWorkspaceItem item in items)
        {
            // Items that cannot be copied are skipped. Their connections are skipped later,
            // because they have no entry in copies.
            if (item.CreateNewInstance(false) is not EditorWorkspaceItem copy) continue;
            // Each copy keeps its offset from the copy location. With copy location (100, 100), an
            // item at (150, 120) and the mouse at (400, 300), the copy goes to (450, 320). With
            // Shift the target is the copy location, so the copy lands at (150, 120).
            Point position = new(target.X + item.Margin.Left - copyLocation.X, target.Y + item.Margin.Top - copyLocation.Y);
            // Copies are added to the cache without centering, snapping or a per-item search
            // refresh.
            AddWorkspaceItem(copy, position.ToPoint2D(), false, false, true, false, false, false);
            copies.Add(item, copy);
        }

        // Layout runs before connecting, so the new connectors have positions for their lines.
        UpdateLayout();
        foreach (ConnectionToRestore restore in _ClipboardProvider.GetClipboardConnections())
        {
            // A connection is rebuilt only when both of its ends were copied and both copies are
            // IO containers.
            if (restore.Connection.Input.IOParent is not EditorWorkspaceItem inputParent
                || restore.Connection.Output.IOParent is not EditorWorkspaceItem outputParent
                || !copies.TryGetValue(inputParent, out EditorWorkspaceItem? newInputParent)
                || !copies.TryGetValue(outputParent, out EditorWorkspaceItem? newOutputParent)
                || newInputParent is not IIOElementContainer inputContainer
                || newOutputParent is not IIOElementContainer outputContainer) continue;

            List<IIOElement> inputs = inputContainer.GetInputs();
            List<IIOElement> outputs = outputContainer.GetOutputs();
            // Indexes outside the copies' input or output lists, including −1, skip the
            // connection.
            if (restore.InputIndex < 0 || restore.InputIndex >= inputs.Count || restore.OutputIndex < 0 || restore.OutputIndex >= outputs.Count) continue;
            if (inputs[restore.InputIndex] is IOElement input && outputs[restore.OutputIndex] is IOElement output)
                await TryAddConnection(output, input);
        }

        // After a cut, the originals are removed from their source workspace (this one if none was
        // stored) and from the cache. The clipboard is emptied, so a second paste does nothing.
        if (_ClipboardProvider.IsCutInsteadOfCopy())
        {
            EditorWorkspace cutWorkspace = _ClipboardProvider.GetClipboardCutWorkspace() ?? this;
            cutWorkspace.RemoveItems(items);
            cutWorkspace.ClearSelectedItems(true);
            _ClipboardProvider.ClearClipboardCollection();
            _ClipboardProvider.ClearClipboardConnections();
        }

        ClearSelectedItems();
        // The pasted copies become the new selection.
        SelectItems(copies.Values.ToList());
        ExpandContent();
        await UpdateSearch(null);
        SendActivity($"{copies.Count} items pasted");
        await SetBusy(false);
        return true;
    }

    #endregion

    #region path finding raster

    /// <summary>
    /// The search grid of the current item layout (the stored one when asked and available), drawn as raster when asked
    /// </summary>
    private SearchGrid GetSearchGrid(bool showRaster, bool useStoredGrid)
    {
        // Reuses the stored grid only when asked and one exists. Otherwise the grid is built from
        // the current items. Either way it becomes CurrentSearchGrid.
        SearchGrid grid = useStoredGrid && CurrentSearchGrid != null ? CurrentSearchGrid : _SearchGridBuilder.BuildSearchGrid(ContentGrid);
        CurrentSearchGrid = grid;
        if (showRaster) ReplacePathFindingRaster(grid);
        return grid;
    }

    private void ReplacePathFindingRaster(SearchGrid searchGrid)
    {
        // Without the raster grid template part, nothing is drawn and ShowPathFindingRaster stays
        // unchanged.
        if (_PathFindingRasterGrid == null) return;
        _PathFindingRasterGrid.Children.Clear();
        _PathFindingRasterGrid.Children.Add(SearchGridBuilder.DrawPathFindingRaster(searchGrid));
        ShowPathFindingRaster = true;
    }

    private void RemovePathFindingRaster()
    {
        _PathFindingRasterGrid?.Children.Clear();
        ShowPathFindingRaster = false;
    }

    private void UpdatePathFindingRaster_Button_Click(object sender, RoutedEventArgs e)
    {
        // The button always builds a fresh grid from the current layout and draws it.
        GetSearchGrid(true, false);
    }

    private void RemovePathFindingRaster_Button_Click(object sender, RoutedEventArgs e)
    {
        RemovePathFindingRaster();
    }

    #endregion

    #region settings

    private async Task OpenWorkspaceSettings(WorkspaceSetting setting)
    {
        // The flyout is opened first, then the requested settings page is sent as a message.
        await OpenWorkspaceSettingsFlyout();
        ControlMessenger?.Send(new NavigateToSettingsPageMessage(setting));
    }

    private void SettingsFlyout_SettingsSaved(object? sender, SaveCurrentSettingsEventArgs e)
    {
        WorkspaceSettings settings = e.Settings;
        // The saved values are copied into the stored settings and then applied to the workspace
        // properties. ExpandContent runs last, so a new dimension mode or size takes effect at
        // once.
        _CurrentWorkspaceSettings.DimensionWidth = settings.DimensionWidth;
        _CurrentWorkspaceSettings.DimensionHeight = settings.DimensionHeight;
        _CurrentWorkspaceSettings.DimensionMode = settings.DimensionMode;
        _CurrentWorkspaceSettings.EnableSnapping = settings.EnableSnapping;
        _CurrentWorkspaceSettings.UseSmartLines = settings.UseSmartLines;
        _CurrentWorkspaceSettings.PathMode = settings.PathMode;
        _CurrentWorkspaceSettings.AlwaysDisplayToolTipForLongDataKonfigSNames = settings.AlwaysDisplayToolTipForLongDataKonfigSNames;

        WorkspaceDimensionMode = settings.DimensionMode;
        DimensionMode = settings.DimensionMode;
        EnableSnapping = settings.EnableSnapping;
        UseSmartLines = settings.UseSmartLines;
        PathMode = settings.PathMode;
        AlwaysDisplayToolTipForLongDataKonfigSNames = settings.AlwaysDisplayToolTipForLongDataKonfigSNames;

        ExpandContent();
        ShowToast("Workspace settings have been saved");
    }

    #endregion

    #region search

    /// <summary>
    /// Dims every item that does not match the active page search; without an active search all items are shown normally
    /// </summary>
    private async Task UpdateSearch(EditorPageSearchUpdateMessage? message)
    {
        IEditorSearchStatusService? status = SearchStatusService;
        // An incoming message decides whether the search is active. Without a message the search
        // status service decides, and without both the search is off. The filter always comes from
        // the service.
        bool isActive = message?.IsActive ?? status?.IsPageSearchActive ?? false;
        string filter = status?.PageSearchFilterString ?? "";

        _CurrentSearchResults.Clear();
        List<EditorWorkspaceItem> items = ContentGrid.Children.OfType<EditorWorkspaceItem>().ToList();
        // With no active search or a blank filter, every item is shown fully and a Reset event is
        // raised. The result list stays empty.
        if (!isActive || string.IsNullOrWhiteSpace(filter))
        {
            foreach (EditorWorkspaceItem item in items) item.Opacity = 1;
            SearchHasBeenUpdated?.Invoke(this, SearchHasBeenUpdatedEventArgs.Reset());
            return;
        }

        foreach (EditorWorkspaceItem item in items)
        {
            bool matches = item.DoesFilterStringMatch(filter);
            // Items that do not match are dimmed to 0.3 but stay on the workspace and can still be
            // used.
            item.Opacity = matches ? 1 : 0.3;
            if (matches) _CurrentSearchResults.Add(item);
        }

        SearchHasBeenUpdated?.Invoke(this, SearchHasBeenUpdatedEventArgs.Search(filter, SearchType.Everywhere));
        await Task.CompletedTask;
    }

    #endregion

    #region zoom and pan

    private void ZoomAndPanControl_MouseDown(object sender, MouseButtonEventArgs e)
    {
        // Panning starts with the middle button, or the left button while Space is held. Capturing
        // the mouse keeps move events coming when the pointer leaves the control.
        if (e.ChangedButton != MouseButton.Middle && !(e.ChangedButton == MouseButton.Left && Keyboard.IsKeyDown(Key.Space))) return;
        _PanningContentStartingPosition = e.GetPosition(_ZoomAndPanControl);
        _ZoomAndPanControl?.CaptureMouse();
        e.Handled = true;
    }

    private void ZoomAndPanControl_MouseUp(object sender, MouseButtonEventArgs e)
    {
        // Only a mouse-up that ends a running pan is marked handled. Other mouse-ups pass through.
        if (_PanningContentStartingPosition == null) return;
        _PanningContentStartingPosition = null;
        _ZoomAndPanControl?.ReleaseMouseCapture();
        e.Handled = true;
    }

    private void ZoomAndPanControl_MouseMove(object sender, MouseEventArgs e)
    {
        if (_PanningContentStartingPosition is not Point start) return;
        Point current = e.GetPosition(_ZoomAndPanControl);
        // The screen movement is divided by the scale to get content units: 100 px at scale 2
        // moves 50. The offset is reduced so the content follows the mouse, clamped at 0.
        Vector moved = (current - start) / (ContentScale > 0 ? ContentScale : 1);
        ContentOffsetX = Math.Max(0, ContentOffsetX - moved.X);
        ContentOffsetY = Math.Max(0, ContentOffsetY - moved.Y);
        // The start point moves to the current position, so each move applies only its own
        // distance.
        _PanningContentStartingPosition = current;
        e.Handled = true;
    }

    /// <summary>
    /// Ctrl + wheel zooms around the mouse, the wheel alone scrolls (with Shift: sideways)
    /// </summary>
    private void ZoomAndPanControl_MouseWheel(object sender, MouseWheelEventArgs e)
    {
        // A scale of 0 or less is treated as 1 to avoid dividing by zero.
        double scale = ContentScale > 0 ? ContentScale : 1;
        if (WPF.Business.HotkeyHelper.CtrlPressed())
        {
            Point mouse = e.GetPosition(ContentGrid);
            // Each wheel notch scales by 1.1, clamped to the range 0.1 to 5.
            double newScale = Math.Clamp(scale * (e.Delta > 0 ? 1.1 : 1 / 1.1), 0.1, 5);
            // Keeps the content point under the mouse in place. With the mouse at content x 500,
            // offset 300 and scale 1, zooming to 1.1 gives 500 − 200 / 1.1 ≈ 318.2, so the point
            // stays 200 screen pixels from the left edge.
            ContentOffsetX = Math.Max(0, mouse.X - (mouse.X - ContentOffsetX) * scale / newScale);
            ContentOffsetY = Math.Max(0, mouse.Y - (mouse.Y - ContentOffsetY) * scale / newScale);
            ContentScale = newScale;
        }
        else if (WPF.Business.HotkeyHelper.ShiftPressed())
            ContentOffsetX = Math.Max(0, ContentOffsetX - e.Delta / scale);
        else
            ContentOffsetY = Math.Max(0, ContentOffsetY - e.Delta / scale);
        e.Handled = true;
    }

    private void ZoomAndPanControl_MouseEnter(object sender, MouseEventArgs e)
    {
        // The eraser follower is shown on entering the control only in erasing mode.
        if (CurrentMode == CurrentEditorMode.Erasing) EnableEraserMouseFollower();
    }

    private void ZoomAndPanControl_MouseLeave(object sender, MouseEventArgs e)
    {
        // Leaving the control ends any pan and hides the eraser follower.
        _PanningContentStartingPosition = null;
        DisableEraserMouseFollower();
    }

    #endregion
}
