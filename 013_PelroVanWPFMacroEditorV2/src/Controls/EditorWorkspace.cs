using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows.Threading;
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using SiMon_Common.DataStructures;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Models;
using SiMon_Common.Services.Notifications;
using PelroVan.WPF.Controls;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Controls.Information;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Controls.Lines;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Pathfinding;

namespace PelroVan.WPF.MacroEditorV2.Controls;

/// <summary>
/// The actual editor workspace, limited by its <see cref="_MinWorkspaceWidth"/> and <see cref="_MinWorkspaceHeight"/> and 
/// <see cref="_MaxWorkspaceWidth"/> and <see cref="_MaxWorkspaceHeight"/> The available space for using the macro editor.
/// </summary>
public partial class EditorWorkspace : EditorItemBase, IEditorWorkspace
{
    #region members

    /// <summary>
    /// Workspace dimensions are kept between these minimum and maximum bounds. The minimum is
    /// exactly 3 by 2 DIN A4 pages: 3 × 2480 = 7440 wide and 2 × 3508 = 7016 high.
    /// </summary>
    private const double _MinWorkspaceWidth = 7440d;
    private const double _MinWorkspaceHeight  = 7016d;
    private const double _MaxWorkspaceWidth = 25000d;
    private const double _MaxWorkspaceHeight = 25000d;
    private const double _EraserDiameter = 30d;
    /// <summary>
    /// CurrentEraserDiameter starts at _EraserDiameter, which is 30 and lies inside the 10 to 100
    /// range given here.
    /// </summary>
    private const double _EraserDiameterMin = 10d;
    private const double _EraserDiameterMax = 100d;

    private const double _DinA4Width = 2480d;
    private const double _DinA4Height = 3508d;
    /// <summary>
    /// Spacing of the raster grid in workspace units. The minimum width 7440 divided by 25 is
    /// 297.6, so the raster does not divide the minimum width into whole cells.
    /// </summary>
    private const int _RasterSize = 25;

    /// <summary>
    /// Contains all <see cref="EditorLine"/> objects inside the editor workspace
    /// </summary>
    private readonly BiDictionary<IOConnection, EditorLine> _LineDictionary = new ();

    /// <summary>
    /// Mapping between <see cref="IIOElementContainer"/> and their <see cref="EditorLine"/>
    /// </summary>
    private readonly Dictionary<IIOElementContainer, List<EditorLine>> _EditorItemLines = [];

    /// <summary>
    /// Contains all currently selected <see cref="EditorWorkspaceItem"/>
    /// </summary>
    private readonly Dictionary<EditorWorkspaceItem, Point> _CurrentlySelectedItems = [];

    /// <summary>
    /// <see cref="SelectionBorderItem"/> suround the current multi selection
    /// </summary>
    private readonly SelectionBorderItem _CurrentlySelectedItemsBorder;

    /// <summary>
    /// All currently highlighted <see cref="IOElement"/> of all <see cref="EditorWorkspaceItem"/>
    /// </summary>
    private readonly List<IOElement> _CurrentlyHighlightedIOElements = [];

    /// <summary>
    /// All current search results of all types for inside this workspace
    /// </summary>
    private readonly List<EditorWorkspaceItem> _CurrentSearchResults = [];

    /// <summary>
    /// Zooming and panning control
    /// </summary>
    private ZoomAndPanControl? _ZoomAndPanControl;

    /// <summary>
    /// Parent for <see cref="ContentGrid"/>
    /// </summary>
    private Grid? _ContentGridParent;

    /// <summary>
    /// Represents the temporarily used outlines for the <see cref="IOElement"/> during moving around
    /// </summary>
    private readonly Border _CurrentPlacementPreviewBorder;

    /// <summary>
    /// Presents the currently hovered <see cref="EditorLine"/>
    /// </summary>
    private EditorLine _HoveredLine;

    /// <summary>
    /// Presents the currently selected <see cref="EditorLine"/>
    /// </summary>
    private EditorLine _SelectedLine;

    /// <summary>
    /// The '<see cref="WorkspaceSettingsFlyout"/>'
    /// </summary>
    private WorkspaceSettingsFlyout _WorkspaceSettingsFlyout;

    /// <summary>
    /// The <see cref="WorkspaceSettings"/> of this workspace
    /// </summary>
    private readonly WorkspaceSettings _CurrentWorkspaceSettings;

    /// <summary>
    /// The <see cref="ComboBox"/> used for manually switching between <see cref="PageSearchType"/> during <see cref="CurrentMode"/>
    /// </summary>
    private ComboBox _SearchTypeComboBox;

    /// <summary>
    /// Indicates wether this is the first loading alignment call, so the workspace positioning works properly
    /// </summary>
    private bool _FirstLoadingFinished;

    /// <summary>
    /// The <see cref="Grid"/> used to displayed the <see cref="SearchGrid"/> pathing tiles
    /// </summary>
    private Grid _PathFindingRasterGrid;

    /// <summary>
    /// Indicates wether the wires should "skip" this mouse up action during OnMouseUp
    /// </summary>
    private bool _SkipNextMouseUp;

    /// <summary>
    /// Indicates wether a selection is currently in progress
    /// </summary>
    private bool _CurrentlySelecting;

    /// <summary>
    /// Indicates wether at least one dragging movement happened
    /// </summary>
    private bool _AtLeastOneDraggingMovement;

    /// <summary>
    /// The currently selected <see cref="IOElement"/>
    /// </summary>
    private IOElement _CurrentSelectedIOElement;

    /// <summary>
    /// The <see cref="IIOElementContainer"/> of the currently selected <see cref="IOElement"/>
    /// </summary>
    private IIOElementContainer _CurrentlySelectedIOElementContainer;

    /// <summary>
    /// Provides clipboard access
    /// </summary>
    private readonly ClipboardProvider _ClipboardProvider = ClipboardProvider.GetClipboardProvider();

    private bool _MouseFollowerIsEnabled;

    /// <summary>
    /// Fixed horizontal offset between max pane and background image
    /// </summary>
    private const double _FixedHorizontalOffset = 100;

    /// <summary>
    /// Fixed vertical offset between max pane and background image
    /// </summary>
    private const double _FixedVerticalOffset = -50;

    /// <summary>
    /// Lines relevant during dragging
    /// </summary>
    private readonly List<EditorLine> _LinesRelevantForDragging = [];

    /// <summary>
    /// The color for the <see cref="_Eraser"/>
    /// </summary>
    private static readonly Color _EraserColor = new() {A = 75, R = 230, G = 80, B = 80};

    /// <summary>
    /// Active <see cref="Brush"/> for <see cref="_Eraser"/>
    /// </summary>
    private static readonly Brush _ActiveEraserFillBrush = new SolidColorBrush(_EraserColor);

    /// <summary>
    /// <see cref="DispatcherTimer"/> for initial loading
    /// </summary>
    private readonly DispatcherTimer _LoadTimer = new ();

    /// <summary>
    /// Indicates wether <see cref="SearchGrid"/> should be updated on next tick
    /// </summary>
    private bool _UpdateOnNextTick = true;

    /// <summary>
    /// Update semaphore
    /// </summary>
    private SemaphoreSlim _UpdateOnTickSemaphore = new(1, 1);

    /// <summary>
    /// Builds searh grid for items
    /// </summary>
    private readonly SearchGridBuilder _SearchGridBuilder = new DownscaledSearchGridBuilder();

    /// <summary>
    /// <see cref="Ellipse"/> used for indicating <see cref="EditorAction.Erasing"/>
    /// </summary>
    private readonly Ellipse _Eraser;

    /// <summary>
    /// Encapsulates the <see cref="EditorItemCache"/>
    /// </summary>
    private EditorItemCache _EditorItemCache = new();

    #region Starting points of events

    private Point? _PanningContentStartingPosition;
    private Point? _MultiSelectionGridStartingPosition;
    private Point? _DraggingStartPoint;

    #endregion

    #region For movement

    /// <summary>
    /// Selected element to determine borders of currently selection
    /// </summary>
    private FrameworkElement _CurrentSelectionSpanItem;

    /// <summary>
    /// Full displayed <see cref="EditorLine"/> within the selection area
    /// </summary>
    private readonly List<EditorLine> _FullItemLinesInSelection = [];

    #endregion

    #region Observable properties

    /// <summary>
    /// Defines if this workspace is the currently active visible workspace
    /// </summary>
    [ObservableProperty]
    private bool _IsActiveWorkspace;
    [ObservableProperty]
    private Grid _ContentGrid = new();
    [ObservableProperty]
    private Grid _LineContainer = new();
    [ObservableProperty]
    private Grid _PreviewContainer = new();
    [ObservableProperty]
    private Grid _SelectionGrid = new();
    [ObservableProperty]
    private Grid _EraserContainerGrid = new();
    [ObservableProperty]
    private Grid _SelectionBorderContainer = new();
    [ObservableProperty]
    private Grid _TestGrid = new() { Visibility = Visibility.Collapsed };
    [ObservableProperty]
    private EditorItemCacheControl _CacheControl = new();
    [ObservableProperty]
    private EditorItemSettingsBase _FlyoutControl = new();
    [ObservableProperty]
    private EditorItemBase _WorkspaceSettingsFlyoutControl = new();
    [ObservableProperty]
    private bool _ShowCacheControl;
    [ObservableProperty]
    private bool _ShowItemFlyout;
    [ObservableProperty]
    private bool _ShowSelectionBorder;
    [ObservableProperty]
    private bool _ShowSnappingPreview;
    [ObservableProperty]
    private bool _ShowRasterGridLines = true;
    [ObservableProperty]
    private bool _ShowModeAndSettingsBar = true;
    [ObservableProperty]
    private bool _ShowSearchFlyout;
    [ObservableProperty]
    private bool _ShowWorkspaceSettingsFlyout;
    [ObservableProperty]
    private IEditorSearchStatusService? _SearchStatusService;
    [ObservableProperty]
    private IPageSearchService? _SearchService;
    [ObservableProperty]
    private WorkspaceSetting _CurrentWorkspaceSetting;
    [ObservableProperty]
    private CurrentEditorMode _CurrentMode;
    [ObservableProperty]
    private CurrentEditorAction _CurrentAction;

    /// <summary>
    /// Workspace height
    /// </summary>
    [ObservableProperty]
    private double _WorkspaceHeight;

    /// <summary>
    /// Workspace width
    /// </summary>
    [ObservableProperty]
    private double _WorkspaceWidth;

    /// <summary>
    /// The computed content width
    /// </summary>
    [ObservableProperty]
    private double _ContentWidth = _MinWorkspaceWidth;

    /// <summary>
    /// The computed content height
    /// </summary>
    [ObservableProperty]
    private double _ContentHeight = _MinWorkspaceHeight;

    /// <summary>
    /// The current content scale (zoming of this workspace)
    /// </summary>
    [ObservableProperty]
    private double _ContentScale = 1;

    /// <summary>
    /// The current content offset on x-axis (bounding box)
    /// </summary>
    [ObservableProperty]
    private double _ContentOffsetX;

    /// <summary>
    /// The current content offset on y-axis (bounding box)
    /// </summary>
    [ObservableProperty]
    private double _ContentOffsetY;

    /// <summary>
    /// Current x-axis position of hovered item/line
    /// </summary>
    [ObservableProperty]
    private double _HoverItemXCoordinate;

    /// <summary>
    /// Current y-axis position of hovered item/line
    /// </summary>
    [ObservableProperty]
    private double _HoverItemYCoordinate;

    /// <summary>
    /// Viewport width
    /// </summary>
    [ObservableProperty]
    private double _ContentViewportWidth =  double.NaN;

    /// <summary>
    /// Viewport height
    /// </summary>
    [ObservableProperty]
    private double _ContentViewportHeight  = double.NaN;

    /// <summary>
    /// The current <see cref="WorkspaceDimensionMode"/>
    /// </summary>
    [ObservableProperty]
    private WorkspaceDimensionMode _DimensionMode;

    /// <summary>
    /// The current <see cref="WorkspaceDimensionMode"/>
    /// </summary>
    [ObservableProperty]
    private WorkspaceDimensionMode _WorkspaceDimensionMode = WorkspaceDimensionMode.DynamicDinA4;

    /// <summary>
    /// Will be applied to all <see cref="IOElement"/> objects -> supports visibility of long names
    /// </summary>
    [ObservableProperty]
    private bool _AlwaysDisplayToolTipForLongDataKonfigSNames;

    /// <summary>
    /// Indicates if snapping for <see cref=" EditorWorkspaceItem"/> is enabled
    /// </summary>
    [ObservableProperty]
    private bool _EnableSnapping = true;

    /// <summary>
    /// Wheter <see cref="EditorLine"/> are drawn automatically or not
    /// </summary>
    [ObservableProperty]
    private bool _UseSmartLines = true;

    /// <summary>
    /// The number of currently selected <see cref="EditorWorkspaceItem"/>
    /// </summary>
    [ObservableProperty]
    private int _CurrentlySelectedItemCount;

    /// <summary>
    /// Current <see cref="PathMode"/>
    /// </summary>
    [ObservableProperty]
    private PathMode _PathMode;

    /// <summary>
    /// <see cref="PathFindingFacade"/> for <see cref="PathFinding"/>.
    /// </summary>
    [ObservableProperty]
    private PathFindingFacade _PathFindingFacade = new PathFindingFacade();

    /// <summary>
    /// Indicates wether the <see cref="SearchGrid"/> is shown
    /// </summary>
    [ObservableProperty]
    private bool _ShowPathFindingRaster;

    [ObservableProperty]
    private SearchGrid _CurrentSearchGrid;

    /// <summary>
    /// Indicates wether the <see cref="EditorAction.Erasing"/> mode can be selected
    /// </summary>
    [ObservableProperty]
    private bool _IsErasingModeSelectable = true;

    /// <summary>
    /// The current diameter of the <see cref="EditorErasingItem"/> during <see cref="EditorMode.Erase"/>
    /// </summary>
    [ObservableProperty]
    private double _CurrentEraserDiameter = _EraserDiameter;

    /// <summary>
    /// The fill brush for the <see cref="EditorErasingItem"/>
    /// </summary>
    [ObservableProperty]
    private Brush _EraserFillBrush = _ActiveEraserFillBrush;

    [ObservableProperty]
    private bool _IsCurrentlyBusy;
    [ObservableProperty]
    private string _CurrentlyBusyMessage = "";

    /// <summary>
    /// Indicates wether the toast message is visible, text is bounded to <see cref="ToastMessage"/>
    /// </summary>
    [ObservableProperty]
    private bool _IsToastVisible;

    /// <summary>
    /// The next toast message
    /// </summary>
    [ObservableProperty]
    private string _ToastMessage = "";

    #endregion

    #endregion

    #region events

    /// <summary>
    /// Raised when the <see cref="EditorWorkspace.EditorItemCache"/> has been updated
    /// </summary>
    public event EventHandler? ItemCacheUpdated;

    /// <summary>
    /// Raised when opening the cache analysis window is requested
    /// </summary>
    public event EventHandler<OpenCacheAnalysisWindowEventArgs>? OpenCacheAnalysisWindowRequest;

    /// <summary>
    /// Called when <see cref="CurrentMode"/> has been changed
    /// </summary>
    public event EventHandler<CurrentEditorMode>? EditorModeChanged;

    /// <summary>
    /// Raised when the first opening loading step has finished (dont remove!)
    /// </summary>
    public event EventHandler? FirstLoadingFinished;

    /// <summary>
    /// Sends an <see cref="BusyMessage"/> in an asynchronous context
    /// </summary>
    public event AsyncBusyMessageHandler<BusyMessage>? IsBusy;

    /// <summary>
    /// Raised when the <see cref="SearchMessage"/> has been send and updated the visual feedback of all <see cref="IPageSearentiable"/> objects in this workspace
    /// </summary>
    public event EventHandler<SearchHasBeenUpdatedEventArgs>? SearchHasBeenUpdated;

    #endregion

    #region dependency properties

    public static readonly DependencyProperty DialogServiceProperty = DependencyProperty.Register(nameof(DialogService), typeof(ISimonDialogService), typeof(EditorWorkspace));
    public static readonly DependencyProperty NotificationsProperty = DependencyProperty.Register(nameof(Notifications), typeof(INotificationManagerService), typeof(EditorWorkspace));
    /// <summary>
    /// Debug menus are hidden by default. ShowDebugMenusPropertyChanged runs on every change of the
    /// value.
    /// </summary>
    public static readonly DependencyProperty ShowDebugMenusProperty = DependencyProperty.Register(nameof(ShowDebugMenus),typeof(bool),typeof(EditorWorkspace),new PropertyMetadata(false, ShowDebugMenusPropertyChanged));

    #endregion

    static EditorWorkspace()
    {
        // Points WPF at the implicit style keyed by this type, so the control template for
        // EditorWorkspace is used instead of the base class template.
        DefaultStyleKeyProperty.OverrideMetadata(typeof(EditorWorkspace),new FrameworkPropertyMetadata(typeof(EditorWorkspace)));
    }

    /// <summary>
    /// Creates the workspace in the given starting mode
    /// </summary>
    public EditorWorkspace(CurrentEditorMode startingMode)
    {
        // Create content grid
        ContentGrid = new Grid
        {
            ClipToBounds = false,
            Tag = "Container"
        };

        // Create selection border
        _CurrentlySelectedItemsBorder = new SelectionBorderItem();
        // The selection border is made draggable and given its transform and remove handlers once,
        // here. The same instance is reused for every multi-selection and never recreated.
        AddDraggableItemHandler(_CurrentlySelectedItemsBorder);
        RegisterSelectionItemEventHandler(_CurrentlySelectedItemsBorder);

        SelectionBorderContainer = new Grid
        {
            ClipToBounds = true,
            HorizontalAlignment = HorizontalAlignment.Left,
            VerticalAlignment = VerticalAlignment.Top,
            IsHitTestVisible = true
        };
        SelectionBorderContainer.Children.Add(_CurrentlySelectedItemsBorder);

        // Create snapping preview shadow
        _CurrentPlacementPreviewBorder = new Border
        {
            Background = Brushes.BurlyWood,
            Opacity = .75d,
            BorderThickness = new Thickness(1)
        };
        // The border brush comes from a dynamic resource reference, so it follows resource
        // dictionary changes. It stays unset if no resource with that key is found.
        _CurrentPlacementPreviewBorder.SetResourceReference(Border.BorderBrushProperty, "Black_Dotted_DrawingBrush");

        PreviewContainer = new Grid
        {
            ClipToBounds = true,
            HorizontalAlignment = HorizontalAlignment.Left,
            VerticalAlignment = VerticalAlignment.Top,
            IsHitTestVisible = true
        };
        PreviewContainer.Children.Add(_CurrentPlacementPreviewBorder);

        // Create eraser 
        _Eraser = new Ellipse
        {
            HorizontalAlignment = HorizontalAlignment.Left,
            VerticalAlignment = VerticalAlignment.Top,
            IsHitTestVisible = false
        };

        // Set needed bindings
        Binding fillBinding = new Binding(nameof(EraserFillBrush)) {Source = this};
        _Eraser.SetBinding(Ellipse.FillProperty, fillBinding);

        // One binding is shared by Width and Height so the eraser always stays a circle of
        // diameter CurrentEraserDiameter, which starts at 30.
        Binding widthAndHeightBinding = new Binding(nameof(CurrentEraserDiameter)) {Source = this};
        _Eraser.SetBinding(WidthProperty, widthAndHeightBinding);
        _Eraser.SetBinding(HeightProperty, widthAndHeightBinding);

        EraserContainerGrid = new Grid
        {
            ClipToBounds = true,
            Background = Brushes.Transparent
        };
        EraserContainerGrid.Children.Add(_Eraser);

        TestGrid = new Grid
        {
            ClipToBounds = true,
            HorizontalAlignment = HorizontalAlignment.Left,
            VerticalAlignment = VerticalAlignment.Top,
            IsHitTestVisible = true,
            Visibility = Visibility.Collapsed
        };

        // Set default workspace settings
        _CurrentWorkspaceSettings = CreateDefaultWorkspaceSettings();

        // Defaults
        if (startingMode == CurrentEditorMode.DatakonfigMigration || startingMode == CurrentEditorMode.DatakonfigMigrationPlay)
        {
            ShowModeAndSettingsBar = false;
        }
        
        // Set current mode
        CurrentMode = startingMode;

        // Reset action to default
        ResetEditorAction();

        // Is necessary for key presses or directly call on children the "Focus()" method of this type 
        Focusable = true;

        // This runs last so that the handlers are attached only after all fields and properties
        // have their initial values. The property assignments above therefore raise no mode-change
        // logic through this path.
        RegisterLocalEventHandler();
    }

    /// <summary>
    /// Alternate constructor with defaults, which is <see cref="CurrentEditorMode.Edit"/>
    /// </summary>
    public EditorWorkspace() : this(CurrentEditorMode.Edit)
    {
        
    }

    /// <summary>
    /// Returns the current mouse position
    /// </summary>
    Point2D IEditorWorkspace.GetMousePosition() => CompatibilityConverter.ToPoint2D(GetMousePosition());

    /// <summary>
    /// Returns the current mouse position
    /// </summary>
    public Point GetMousePosition() 
        => Mouse.GetPosition(this);

    /// <summary>
    /// Creates and returns the <see cref="WorkspaceSettings"/>
    /// </summary>
    /// <returns></returns>
    private static WorkspaceSettings CreateDefaultWorkspaceSettings()
    {
        // The defaults match the minimum workspace bounds of 7440 by 7016, with snapping and smart
        // lines on and path mode off.
        return new WorkspaceSettings
        {
            DimensionHeight = _MinWorkspaceHeight,
            DimensionWidth = _MinWorkspaceWidth,
            DimensionMode = WorkspaceDimensionMode.DynamicDinA4,
            EnableSnapping = true,
            UseSmartLines = true,
            PathMode = PathMode.StraightLines,
        };
    }

    /// <summary>
    /// Rgisters essential local event handler
    /// </summary>
    private void RegisterLocalEventHandler()
    {
        // Basic keyboard events
        KeyDown += ParentElement_KeyDown;

        // Property changed
        PropertyChanged += EditorWorkspace_PropertyChanged;

        // On loaded
        Loaded += EditorWorkspace_Loaded;

        // First loading finished of all elements is finished
        FirstLoadingFinished += EditorWorkspace_FirstLoadingFinished;
    }

    /// <summary>
    /// Logs the end of the loading process
    /// </summary>
    private void EditorWorkspace_FirstLoadingFinished(object? sender, EventArgs e)
    {
        // This only logs. Any other work on first load belongs in subscribers of
        // FirstLoadingFinished.
        Trace.TraceInformation("Loading editor workspace has now finished");

    }

    /// <summary>
    /// Registers all needed event handler of the <see cref="SelectionBorderItem"/> for interaction with the user
    /// </summary>
    private  void RegisterSelectionItemEventHandler(SelectionBorderItem borderItem)
    {
        // DK changes
        borderItem.InspectDatakonfigChanges += InspectDKChangesItem_InspectDatakonfigChanges;

        // Trasnform lines
        borderItem.TransformLines += BorderItem_TransformLines;

        // Remove all selected items after dropping them
        borderItem.RemoveElements += BorderItem_RemoveElements;
    }

    /// <summary>
    /// Called when <see cref="EditorWorkspace.EditorItemCache"/> has been updated
    /// </summary>
    private void EditorItemCache_ContentUpdated(object? sender, EventArgs e)
    {
        // The cache update is forwarded with the original sender, so subscribers see the cache as
        // the source, not this workspace.
        ItemCacheUpdated?.Invoke(sender, e);
    }

    /// <summary>
    /// Called when a property in this workspace has changed
    /// </summary>
    private void EditorWorkspace_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        string? propertyName = e.PropertyName;

        // Null or whitespace property names, which can mean "all properties changed", are ignored
        // here. In that case no mode-change event is raised.
        if (string.IsNullOrWhiteSpace(propertyName)) return;

        switch (propertyName)
        {
            case nameof(CurrentMode):
                OnEditorModeChanged();
                break;
        }
    }

    /// <summary>
    /// Called when the editor mode has been changed
    /// </summary>
    private void OnEditorModeChanged()
    {
        // Passes the current mode value at the moment the event is raised, not the previous one.
        EditorModeChanged?.Invoke(this, CurrentMode);
    }

    /// <summary>
    /// Called when this workspace has been loaded and an update to <see cref="SearchStatusService"/> must be done
    /// </summary>
    /// <remarks>OnLoad is need to run the search, cause we need have references to all lines and io elements</remarks>
    private async void EditorWorkspace_Loaded(object sender, RoutedEventArgs e)
    {
        // Guards the one-time setup, because Loaded fires again each time the control re-enters
        // the visual tree, for example on tab switches. Without the flag, message handlers and the
        // loading timer would be registered twice and the start position would be reset on every
        // load.
        if (!_FirstLoadingFinished)
        {
            // For initial settup of the editor mode
            OnEditorModeChanged();

            // First alignment of workspace to move editor to default mode
            BringInDefaultPosition();

            // Force update layout
            UpdateLayout();

            // Register loading timer
            EnableDynamicLoading();

            // Register message handler
            RegisterMessageHandler();

            // Set this to true so this logic only runs once
            _FirstLoadingFinished = true;

            // Call first loading finished event
            FirstLoadingFinished?.Invoke(this, EventArgs.Empty);
        }

        // Run search on every load
        await UpdateSearch(null);
    }

}
