/*
 * Routes mouse and keyboard input on the editor workspace into selection, line editing, erasing
 * and IO highlighting. OnApplyTemplate looks up named template parts and attaches their event
 * handlers, and keeps some of those parts in fields. From then on, mouse handlers on the content
 * grid parent branch on CurrentMode and CurrentAction, so a press, the moves that follow and the
 * release act as one gesture. In rubber-band selection, a press stores a start point and a Border,
 * each move resizes that Border, and the release hit-tests the rectangle and fills
 * _CurrentlySelectedItems. Key presses map modifier states to shortcuts, and IO element hover
 * events highlight the opposite ends of connections.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.Controls;
using PelroVan.WPF.Business;
using PelroVan.WPF.Controls;
using PelroVan.WPF.MacroEditorV2.Controls.Information;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Controls.Lines;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_Classes;
using SiMon_Common.Extensions;

namespace PelroVan.WPF.MacroEditorV2.Controls
{
  /// <summary> A container that hosts editor items, such as <see cref="EditorLine"/>, <see cref="EditorCircle"/>, <see cref="EditorRectangle"/> and <see cref="ExtendedEditorLabel"/>. </summary>
  public partial class EditorWorkspace
  {
    /// <inheritdoc />
    public override void OnApplyTemplate()
    {
      // The base template must be applied first, because every part below is looked up in the
      // template that this call sets up.
      base.OnApplyTemplate();

      // Each part is optional: when a name is missing or has a different type, its handlers are
      // not attached and its field keeps its previous value.
      if (Template.FindName(nameof(PART_DimensionButton), this) is Button dimensionButton)
      {
        dimensionButton.Click += DimensionButton_Click;
      }

      if (Template.FindName(nameof(PART_RasterGrid), this) is Grid rasterGrid)
      { }

      if (Template.FindName(nameof(PART_PathFindingRasterGrid), this) is Grid pathFindingRasterGrid)
      {
        _PathFindingRasterGrid = pathFindingRasterGrid;
      }

      if (Template.FindName(nameof(PART_ItemDetailFlyout), this) is Flyout itemDetailFlyout)
      {
        itemDetailFlyout.MouseDown += DetailFlyout_MouseDown;
        itemDetailFlyout.MouseUp += DetailFlyout_MouseUp;
      }

      if (Template.FindName(nameof(PART_UpdatePathFindingRasterButton), this) is Button updatePathFindingRasterButton)
      {
        updatePathFindingRasterButton.Click += UpdatePathFindingRaster_Button_Click;
      }

      if (Template.FindName(nameof(PART_RemovePathFindingRasterButton), this) is Button removePathFindingRasterButton)
      {
        removePathFindingRasterButton.Click += RemovePathFindingRaster_Button_Click;
      }

      if (Template.FindName(nameof(PART_SettingsFlyout), this) is WorkspaceSettingsFlyout settingsFlyout)
      {
        settingsFlyout.SettingsSaved += SettingsFlyout_SettingsSaved;
        settingsFlyout.OpenCacheAnalysisRequest += SettingsFlyout_OpenCacheAnalysisRequest;
        settingsFlyout.SaveCurrentEditorConfigurationRequest += SettingsFlyout_SaveCurrentEditorConfigurationRequest;
        // The flyout is given _CurrentWorkspaceSettings before it is stored, so it opens with the
        // current values.
        settingsFlyout.SetInitValues(_CurrentWorkspaceSettings);
        _WorkspaceSettingsFlyout = settingsFlyout;
      }

      // All four mouse handlers go on the parent grid, so pointer input over the content drives
      // selection, line editing and erasing.
      if (Template.FindName(nameof(PART_ContentGridParent), this) is Grid mainGridParent)
      {
        mainGridParent.MouseDown += ContentParentGrid_MouseDown;
        mainGridParent.MouseMove += ContentParentGrid_MouseMove;
        mainGridParent.MouseUp += ContentParentGrid_MouseUp;
        mainGridParent.MouseLeave += ContentParentGrid_MouseLeave;
        _ContentGridParent = mainGridParent;
      }

      if (Template.FindName(nameof(PART_ZoomAndPanControl), this) is ZoomAndPanControl zoomAndPanControl)
      {
        zoomAndPanControl.MouseDown += ZoomAndPanControl_MouseDown;
        zoomAndPanControl.MouseUp += ZoomAndPanControl_MouseUp;
        zoomAndPanControl.MouseMove += ZoomAndPanControl_MouseMove;
        zoomAndPanControl.MouseWheel += ZoomAndPanControl_MouseWheel;
        zoomAndPanControl.MouseEnter += ZoomAndPanControl_MouseEnter;
        zoomAndPanControl.MouseLeave += ZoomAndPanControl_MouseLeave;
        _ZoomAndPanControl = zoomAndPanControl;
      }
    }

    #region Settings callbacks
    private void SettingsFlyout_SaveCurrentEditorConfigurationRequest(object? sender, SaveCurrentEditorConfigurationEventArgs e)
    {
      // The flyout request and the Ctrl+S shortcut both end in SaveCurrentConfiguration, so both
      // send the same messenger message.
      SaveCurrentConfiguration();
    }

    private void SaveCurrentConfiguration()
    {
      SaveCurrentConfigurationMessage message = new();
      ControlMessenger.Send(message);
    }
    #endregion

    private void SettingsFlyout_OpenCacheAnalysisRequest(object? sender, OpenCacheAnalysisWindowEventArgs e)
    {
      // The flyout's event args are forwarded unchanged, with the workspace as the sender.
      OpenCacheAnalysisWindowRequest?.Invoke(this, e);
    }

    private async void DimensionButton_Click(object sender, RoutedEventArgs e)
    {
      await OpenWorkspaceSettings(WorkspaceSetting.Display);
    }


    private async void ParentElement_KeyDown(object sender, KeyEventArgs e)
    {
      await TriggerKeyDown(e);
    }

    public async Task TriggerKeyDown(KeyEventArgs e)
    {
      // Modifier states are read through HotkeyHelper when the key arrives, not taken from the
      // event arguments.
      var ctrlPressed = HotkeyHelper.CtrlPressed();
      var altPressed = HotkeyHelper.AltPressed();
      var shiftPressed = HotkeyHelper.ShiftPressed();

      // The shortcut handler's result becomes e.Handled, so unmatched keys and Escape keep routing
      // to other handlers.
      e.Handled = await KeyboardShortcutHandler(e.Key, ctrlPressed, altPressed, shiftPressed);
    }

    private async Task<bool> KeyboardShortcutHandler(Key key, bool ctrlPressed, bool altPressed, bool shiftPressed)
    {
      // A key guarded by a "when" clause falls through to default when its modifiers are missing.
      // A plain A, for example, returns false and is left unhandled.
      switch (key)
      {
        case Key.A when ctrlPressed:
          {
            TraceMessage($"Ctrl + {Key.A} recognized");
            SelectAllItems();
            return true;
          }
        case Key.Escape:
          {
            TraceMessage($"{Key.Escape} recognized");
            await ClearOpenFlyouts();
            ClearSelectedItems(true);
            TraceCurrentSelection();
            // Escape closes flyouts and clears the selection, but returns false so the key press
            // is not marked handled.
            return false;
          }
        case Key.Delete:
          {
            TraceMessage($"{Key.Delete} recognized");
            await DeleteSelectedItems();
            return true;
          }
        // The debug menus toggle only when Ctrl, Shift and Alt are all held; any other F7
        // combination reaches default.
        case Key.F7 when ctrlPressed && shiftPressed && altPressed:
          {
            TraceMessage($"Ctrl + Shift + Alt + {Key.F7} recognized");
            ShowDebugMenus = !ShowDebugMenus;
            return true;
          }
        case Key.X when ctrlPressed:
          {
            TraceMessage($"Ctrl + {Key.X} recognized");
            // Cut and copy return whatever AttemptCopySelectionIntoClipboard reports, so a failed
            // copy leaves the key unhandled. The flag is true for Ctrl+X and false for Ctrl+C.
            return AttemptCopySelectionIntoClipboard(true);
          }
        case Key.C when ctrlPressed:
          {
            TraceMessage($"Ctrl + {Key.C} recognized");
            return AttemptCopySelectionIntoClipboard(false);
          }
        case Key.V when ctrlPressed:
          {
            TraceMessage($"Ctrl + {Key.V} recognized");
            // Shift held together with Ctrl+V is passed to the paste attempt as its flag.
            return await AttemptPastingClipboard(shiftPressed);
          }
        case Key.F when ctrlPressed:
          {
            TraceMessage($"Ctrl + {Key.F} recognized");
            await OpenSearchFlyout();
            return true;
          }
        case Key.S when ctrlPressed:
          {
            TraceMessage($"Ctrl + {Key.S} recognized");
            SaveCurrentConfiguration();
            return true;
          }
        case Key.Up:
        case Key.Down:
        case Key.Left:
        case Key.Right:
          {
            // Arrow keys are always reported as handled, whatever modifiers are held and even when
            // nothing is selected.
            MoveSelectedItemsWithKeyboard(key);
            return true;
          }
        default:
          {
            return false;
          }
      }
    }

    private async void ContentParentGrid_MouseDown(object sender, MouseButtonEventArgs e)
    {
      // Only the left button starts an action. In modes other than Selecting and Erasing, a left
      // press does nothing here.
      if (e.ChangedButton != MouseButton.Left) return;

      switch (CurrentMode)
      {
        case CurrentEditorMode.Selecting:
          {
            await HandleContentGridMouseDownForSelectingMode();
            break;
          }
        case CurrentEditorMode.Erasing:
          {
            await HandleContentGridMouseDownForErasingMode();
            break;
          }
      }
    }

    private async Task HandleContentGridMouseDownForSelectingMode()
    {
      // Focus is taken before any early return, so even a press that starts nothing still moves
      // keyboard focus to the workspace.
      Focus();

      // The checks run in priority order: waiting for IO input, the selection border, an editor
      // item, a line, and then an already running multi-selection. The first match ends the
      // method, so a rubber band starts only on empty space.
      if (CurrentAction == CurrentEditorAction.WaitingForSecondIOInput)
      {
        TraceMessage("Currently waiting for second io input");
        return;
      }

      var currentPosition = Mouse.GetPosition(ContentGrid);

      //Check if we hit the selection border
      if (IsMouseOverSelectionBorder(currentPosition))
      {
        TraceMessage("MouseDown hit the selection border");
        return;
      }

      //Check if we hit an editor item
      if (IsMouseOverEditorItem(currentPosition))
      {
        TraceMessage("MouseDown hit an editor item");
        return;
      }

      //Check if we hit an editorline
      if (IsMouseOverLine(currentPosition, out var lineUnderMousePosition) && lineUnderMousePosition != null)
      {
        TraceMessage("MouseDown hit an editor line");
        // A line press selects that line and returns before the multi-selection check, so no
        // rubber band starts on a line.
        await HandleMouseOverLineDuringMouseDown(lineUnderMousePosition);
        return;
      }

      //Check if multi selection is currently in progress
      if (CurrentAction == CurrentEditorAction.MultiSelecting) return;

      HandleMouseDownStartingMultiSelection(currentPosition);
    }

    private async Task HandleContentGridMouseDownForErasingMode()
    {
      Focus();

      // PerformingEraserMovement is what ContentParentGrid_MouseMove checks to keep erasing while
      // the button is held. MouseUp, or leaving with the left button pressed, ends it.
      CurrentAction = CurrentEditorAction.PerformingEraserMovement;
      Trace.TraceInformation("Starting erasing mode");
      SetEraserActive();
      await Erase();
    }

    private async void ContentParentGrid_MouseMove(object sender, MouseEventArgs e)
    {
      var currentPosition = Mouse.GetPosition(ContentGrid);

      //Eraser active movement
      if (CurrentAction == CurrentEditorAction.PerformingEraserMovement)
      {
        // While erasing, each move only calls Erase and returns, so line hover tracking is paused.
        await Erase();
        return;
      }

      if (CurrentAction == CurrentEditorAction.WaitingForSecondMouseDown)
      {
        // Marking the move handled stops it from routing further while a second press is awaited.
        e.Handled = true;
        return;
      }

      // The span element is copied to a local so the null check and the call use the same
      // reference.
      var selectionElement = _CurrentSelectionSpanItem;
      if (CurrentAction == CurrentEditorAction.MultiSelecting && selectionElement != null)
      {
        HandleMouseMoveDuringMultiSelection(currentPosition, selectionElement);
        e.Handled = true;
        return;
      }

      // Reached only when no erase, wait or multi-selection is running, so hover highlighting
      // updates only in those idle moves.
      HandleMouseOverLineDuringMouseMove(currentPosition);
    }

    private async void ContentParentGrid_MouseLeave(object sender, MouseEventArgs e)
    {
      // Leaving the grid with the button still down ends erasing here, because a release outside
      // the grid would not reach ContentParentGrid_MouseUp.
      if (CurrentMode == CurrentEditorMode.Erasing && e.LeftButton == MouseButtonState.Pressed)
      {
        //Reset the current eraser status
        SetEraserInactive();
        await ResetActionStatus(true, true, true, true);
      }
    }


    private async void ContentParentGrid_MouseUp(object sender, MouseButtonEventArgs e)
    {
      if (e.ChangedButton != MouseButton.Left) return;

      if (CurrentMode == CurrentEditorMode.Erasing)
      {
        //Reset the current eraser status
        SetEraserInactive();
        await ResetActionStatus(true, true, true, true);
        return;
      }

      if (CurrentMode == CurrentEditorMode.Selecting)
      {
        // After a line press, the next release is consumed once: the flag is reset and
        // FinishMultiSelection is not called for that release.
        if (_SkipNextMouseUp)
        {
          _SkipNextMouseUp = false;
          return;
        }

        await FinishMultiSelection();
      }
    }

    private async Task FinishMultiSelection()
    {
      var currentPosition = Mouse.GetPosition(ContentGrid);
      // By default the selection is cleared. It is kept only when the rubber band actually
      // selected something, and a release with no multi-selection running always clears it.
      var clearSelectedItems = true;
      var itemsToKeepSelected = new List<EditorWorkspaceItem>();


      if (CurrentAction == CurrentEditorAction.MultiSelecting)
      {
        // The rectangle hit test runs first. FindAndUpdateFullLinesInSelection runs next, while
        // the new selection is in place.
        var selection = FinishMultiSelection(currentPosition);
        itemsToKeepSelected.AddRange(selection);
        FindAndUpdateFullLinesInSelection();
      }

      if (itemsToKeepSelected.Count > 0) clearSelectedItems = false;
      await ResetActionStatus(clearSelectedItems);
    }

    private void HandleMouseOverLineDuringMouseMove(Point currentPosition)
    {
      // There are three cases: the same line hovered again does nothing, the selected line drops
      // any hover tracking, and any other line becomes the hovered line.
      if (IsMouseOverLine(currentPosition, out var foundEditorLine))
      {
        if (Equals(_HoveredLine, foundEditorLine))
        {
          //This line is currently hovered. Skip all actions
          return;
        }

        if (Equals(_SelectedLine, foundEditorLine))
        {
          //Selected lines handle their hover on their own. Needed for
          //reliably changing their status after selection
          _HoveredLine?.SetStatus(EditorItemStatus.Idle);
          _HoveredLine = null;
        }
        else
        {
          _HoveredLine?.SetStatus(EditorItemStatus.Idle);
          // The previous hovered line is set back to Idle before the new one is marked Hovered, so
          // at most one line shows the hover state.
          foundEditorLine?.SetStatus(EditorItemStatus.Hovered);
          _HoveredLine = foundEditorLine;
        }
      }
      else
      {
        // With no line under the pointer, any stored hovered line is set back to Idle and
        // forgotten.
        _HoveredLine?.SetStatus(EditorItemStatus.Idle);
        _HoveredLine = null;
      }
    }

    private async Task HandleMouseOverLineDuringMouseDown(EditorLine lineUnderMousePosition)
    {
      // The action is set to EditingLine before the reset call. The new line is marked Selected
      // only after that call returns, so its state is set last.
      CurrentAction = CurrentEditorAction.EditingLine;

      if (Equals(_HoveredLine, lineUnderMousePosition))
      {
        // Dropping the hovered reference keeps the mouse-move hover logic from later setting this
        // now-selected line back to Idle.
        _HoveredLine = null;
      }

      _SelectedLine?.SetStatus(EditorItemStatus.Idle);
      await ResetActionStatus(true, true, false);
      _SelectedLine = lineUnderMousePosition;
      lineUnderMousePosition?.SetStatus(EditorItemStatus.Selected);
      // SkipNextMouseUp runs last, after the line is selected. ContentParentGrid_MouseUp skips
      // FinishMultiSelection once while _SkipNextMouseUp is set.
      SkipNextMouseUp();
    }

    private void DetailFlyout_MouseUp(object sender, MouseButtonEventArgs e)
    {
      // Marking presses and releases inside the detail flyout as handled stops them from routing
      // up to the elements that contain it.
      e.Handled = true;
    }

    private void DetailFlyout_MouseDown(object sender, MouseButtonEventArgs e)
    {
      e.Handled = true;
    }

    private void HandleMouseDownStartingMultiSelection(Point mousePosition)
    {
      const CurrentEditorAction selectingAction = CurrentEditorAction.MultiSelecting;

      // When IsActionChangePossible refuses MultiSelecting, no start point is stored and no span
      // border is created.
      if (!IsActionChangePossible(selectingAction)) return;

      CurrentAction = selectingAction;

      // The start point anchors every later resize, and the release hit test uses it too.
      _MultiSelectionGridStartingPosition = mousePosition;

      // The span starts with no size, placed by its top-left margin at the press point. Mouse
      // moves then give it a width and height.
      _CurrentSelectionSpanItem = new Border
      {
        BorderThickness = new Thickness(1),
        BorderBrush = Brushes.Black,
        Background = SelectionBackgroundBrush,
        HorizontalAlignment = HorizontalAlignment.Left,
        VerticalAlignment = VerticalAlignment.Top,
        Margin = new Thickness(mousePosition.X, mousePosition.Y, 0, 0)
      };

      SelectionGrid.Children.Add(_CurrentSelectionSpanItem);
    }

    private void HandleMouseMoveDuringMultiSelection(Point mousePosition, FrameworkElement selectionElement, bool isOutOfBounds = false)
    {
      // Without a stored start point there is nothing to resize.
      if (_MultiSelectionGridStartingPosition == null) return;
      var startingPosition = _MultiSelectionGridStartingPosition.Value;

      // Negative coordinates are clamped to 0. For example, with the start at (100, 50) and the
      // pointer at (40, -10), the pointer counts as (40, 0), the span is 60 by 50, and the
      // top-left is (40, 0).
      var currentPositionX = Math.Max(mousePosition.X, 0);
      var currentPositionY = Math.Max(mousePosition.Y, 0);
      var spanSizeX = Math.Abs(startingPosition.X - currentPositionX);
      var spanSizeY = Math.Abs(startingPosition.Y - currentPositionY);

      // Taking the smaller coordinate as the corner lets the pointer drag in any direction from
      // the start point.
      var topLeftX = Math.Min(startingPosition.X, currentPositionX);
      var topLeftY = Math.Min(startingPosition.Y, currentPositionY);

      //Snap the dimensions to the size of the workspace view
      if (spanSizeX + topLeftX > ContentWidth) spanSizeX = ContentWidth - topLeftX;
      // The far edge is clamped to the content size. With ContentWidth 120, a start X of 100 and a
      // pointer X of 150, the span is 50 wide from X 100, which passes 120, so the width becomes
      // 20.
      if (spanSizeY + topLeftY > ContentHeight) spanSizeY = ContentHeight - topLeftY;

      selectionElement.Width = spanSizeX;
      selectionElement.Height = spanSizeY;
      selectionElement.Margin = new Thickness(topLeftX, topLeftY, 0, 0);
    }

    private List<EditorWorkspaceItem> FinishMultiSelection(Point mousePosition)
    {
      // An empty list is returned when no multi-selection was started.
      if (_MultiSelectionGridStartingPosition == null) return new List<EditorWorkspaceItem>();

      var multiSelectionGridStartingPosition = _MultiSelectionGridStartingPosition.Value;

      // Rect(Point, Point) builds the smallest rectangle that holds both points, so the drag
      // direction does not matter.
      var rectangleGeometry = new RectangleGeometry(new Rect(mousePosition, multiSelectionGridStartingPosition));

      //Create a hit-test of the specified geometry on our target visual
      var hitGeometry = new GeometryHitTestParameters(rectangleGeometry);

      //Hit test callback
      var resultCallback = new HitTestResultCallback(OnHitTest);
      // The filter callback adds items to this list while the hit test runs.
      var selectedElements = new List<EditorWorkspaceItem>();

      // The hit test runs unless both width and height are zero. A plain click on empty space
      // selects nothing, but a one-pixel-thin drag is still tested.
      if (!rectangleGeometry.Rect.Width.IsZero() || !rectangleGeometry.Rect.Height.IsZero())
      {
        //Filter callback
        var filterCallback = new HitTestFilterCallback(OnHitTestFilter);

        //Initiate hit testing
        VisualTreeHelper.HitTest(ContentGrid, filterCallback, resultCallback, hitGeometry);
      }

      //Clear the current selection
      ClearSelectedItems();

      // Earlier selections are always dropped, and only the items under the rectangle become
      // selected. The status is not reset here, so the editor action stays as it is.
      if (selectedElements.Count > 0)
      {
        //Found things to select
        SelectItems(selectedElements, true);
        UpdateSelectionBorderDimensions();
      }

      // Clearing SelectionGrid removes the rubber-band border, and the span field is cleared as
      // well.
      SelectionGrid.Children.Clear();
      _CurrentSelectionSpanItem = null;

      return selectedElements;

      // Filter callback. Called for every visual hit
      HitTestFilterBehavior OnHitTestFilter(DependencyObject potentialHitTestTarget)
      {
        //Check what type of element we found
        if (potentialHitTestTarget is FrameworkElement foundGridElement)
        {
          //Only consider elements that inherit from EditorWorkspaceItem
          if (foundGridElement is EditorWorkspaceItem editorWorkspaceItem)
          {
            //Add the element to our selection
            if (!selectedElements.Contains(editorWorkspaceItem))
              selectedElements.Add(editorWorkspaceItem);
          }
        }

        // Every element is collected in the filter callback, and Continue keeps the walk going
        // into its children. The result callback does nothing but continue.
        return HitTestFilterBehavior.Continue;
      }

      // Hit callback. Called after hit test finished
      HitTestResultBehavior OnHitTest(HitTestResult result)
      {
        return HitTestResultBehavior.Continue;
      }
    }

    /// <summary>
    /// Collects every visual of type T inside the rectangle on ContentGrid. Unlike
    /// FinishMultiSelection, it does not skip zero-size rectangles or remove duplicates.
    /// </summary>
    private List<T> FindElementsInRectangle<T>(Point startingPoint, Point endPoint)
    {
      var rectangleGeometry = new RectangleGeometry(new Rect(startingPoint, endPoint));

      //Create a hit-test of the specified geometry on our target visual
      var hitGeometry = new GeometryHitTestParameters(rectangleGeometry);

      //Hit test callback
      var resultCallback = new HitTestResultCallback(OnHitTest);
      var foundElements = new List<T>();

      //Filter callback
      var filterCallback = new HitTestFilterCallback(OnHitTestFilter);

      VisualTreeHelper.HitTest(ContentGrid, filterCallback, resultCallback, hitGeometry);

      return foundElements;

      // Filter callback. Called for every visual hit
      HitTestFilterBehavior OnHitTestFilter(DependencyObject potentialHitTestTarget)
      {
        if (potentialHitTestTarget is T foundElement)
          //Add the element to our selection
          foundElements.Add(foundElement);

        return HitTestFilterBehavior.Continue;
      }

      // Hit callback. Called after hit test finished
      HitTestResultBehavior OnHitTest(HitTestResult result)
      {
        return HitTestResultBehavior.Continue;
      }
    }

    private void SelectAllItems()
    {
      // Only direct children of ContentGrid that are EditorWorkspaceItem are taken.
      var allItems = ContentGrid.Children
        .OfType<EditorWorkspaceItem>()
        .ToArray();

      SelectItems(allItems);
    }

    /// <summary>
    /// Converts the array to a list, so the selection border is updated by the default.
    /// </summary>
    private void SelectItems(params EditorWorkspaceItem[] workspaceItems)
    {
      SelectItems(workspaceItems.ToList());
    }

    private void SelectItems(List<EditorWorkspaceItem> workspaceItems, bool updateSelectionBorderDimensions = true)
    {
      foreach (var viewItem in workspaceItems)
      {
        // Items that are already selected are skipped, so selecting an item twice keeps its first
        // stored position.
        if (_CurrentlySelectedItems.ContainsKey(viewItem)) continue;

        viewItem.SetStatus(EditorItemStatus.Selected);
        // The item's top-left margin at selection time is stored as its value in
        // _CurrentlySelectedItems.
        var currentMargin = viewItem.Margin;
        var position = new Point(currentMargin.Left, currentMargin.Top);
        _CurrentlySelectedItems.Add(viewItem, position);
        TraceMessage($"Selected item {viewItem.ListName}, position: {position}");
      }

      CurrentlySelectedItemCount = _CurrentlySelectedItems.Count;

      if (CurrentlySelectedItemCount > 0)
      {
        // A non-empty selection switches the action to MovingItems and shows the selection border.
        CurrentAction = CurrentEditorAction.MovingItems;
        if (updateSelectionBorderDimensions) UpdateSelectionBorderDimensions();
        ShowSelectionBorder = true;
      }
    }

    private void ClearSelectedItems(bool resetStatus = false)
    {
      // Every selected item is set back to Idle before the dictionary is cleared, so no item keeps
      // its Selected look.
      foreach (var selectedItem in _CurrentlySelectedItems.Select(x => x.Key))
      {
        selectedItem.SetStatus(EditorItemStatus.Idle);
      }

      _CurrentlySelectedItems.Clear();
      CurrentlySelectedItemCount = _CurrentlySelectedItems.Count;
      _FullItemLinesInSelection.Clear();
      ShowSelectionBorder = false;
      ShowSnappingPreview = false;

      // Only callers that pass true, such as Escape, also reset the editor action.
      // FinishMultiSelection passes nothing, so the action stays.
      if (resetStatus) ResetEditorAction();
    }

    private Point GetSelectionCoordinates()
    {
      // The selection's position is the top-left of the selection border's margin.
      var currentMargin = _CurrentlySelectedItemsBorder.Margin;
      var position = new Point(currentMargin.Left, currentMargin.Top);
      return position;
    }

    private void IOElementHolder_IOElementMouseEnter(object? sender, IOElementEventArgs e)
    {
      if (sender is not IIOElementContainer ioElementParent) return;
      if (e.IOElement is not IOElement ioElement) return;

      // Highlighting from an earlier hover is cleared first, so only the current element's
      // partners stay lit.
      RemoveIOHighlighting(ioElementParent, ioElement);

      var connections = GetConnectionsIfExist(ioElement);

      // An element with no connections returns after that clearing, so nothing is highlighted.
      if (connections.Count == 0) return;

      var ioElementsToHighlight = new List<IOElement>();

      foreach (var (connection, line) in connections)
      {
        var otherIOElement = (IOElement?)null;

        // The opposite end is found by reference equality. A connection where the element is
        // neither the input nor the output is skipped.
        if (ReferenceEquals(connection.Input, ioElement)) { otherIOElement = connection.Output; }
        else if (ReferenceEquals(connection.Output, ioElement)) { otherIOElement = connection.Input; }

        if (otherIOElement == null) continue;

        otherIOElement.CurrentlyHighlighted = true;

        ioElementsToHighlight.Add(otherIOElement);
      }

      // The highlighted partners are stored so that the next leave or enter can switch them off.
      _CurrentlyHighlightedIOElements.AddRange(ioElementsToHighlight);
    }

    private void IOElementHolder_IOElementMouseLeave(object? sender, IOElementEventArgs e)
    {
      if (sender is not IIOElementContainer ioElementParent) return;
      if (e.IOElement is not IOElement ioElement) return;

      // Leaving an IO element clears all highlighting.
      RemoveIOHighlighting(ioElementParent, ioElement);
    }

    private void RemoveIOHighlighting(IIOElementContainer ioElementParent, IOElement ioElement)
    {
      // With a null parent or element, the method returns without changing anything.
      if (ioElementParent == null) return;
      if (ioElement == null) return;

      // Every element in _CurrentlyHighlightedIOElements is turned off, not only those connected
      // to ioElement, and then the list is emptied.
      foreach (var highlightedIOElement in _CurrentlyHighlightedIOElements)
      {
        highlightedIOElement.CurrentlyHighlighted = false;
      }

      _CurrentlyHighlightedIOElements.Clear();
    }
  }
}
