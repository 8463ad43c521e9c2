/*
 * Handles user input in the macro editor workspace. A first click on an IO element stores it and
 * its container and switches the action to DefineLine. A second click either opens settings (same
 * element clicked again), is rejected (same container or same connector type), or tries to add a
 * connection. Settings flyouts are closed before a new one is built per item type, and event
 * handlers are attached and detached with each flyout. The remaining helpers gate action
 * transitions, hit-test and position items and lines, move the eraser with the mouse, and shift
 * all items when the content is expanded. _CurrentSelectedIOElement,
 * _CurrentlySelectedIOElementContainer, CurrentAction and FlyoutControl are the state these paths
 * share.
 */
using SiMon_Classes;

using CommunityToolkit.Mvvm.Input;

using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Controls.Information;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Controls.Lines;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Events;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Models;

using SiMon_Common.Messages.Async;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace PelroVan.WPF.MacroEditorV2.Controls;

public partial class EditorWorkspace
{
  #region IOElement Selection
  /// <summary>
  /// Async void because it is an event handler. Events whose sender is not a container, or whose
  /// element is not a concrete IOElement, are ignored.
  /// </summary>
  private async void IOElementHolder_IOElementSelected(object sender, IOElementEventArgs e)
  {
    if (sender is IIOElementContainer ioElementParent
        && e.IOElement is IOElement ioElement)
    {
      // Either condition means a first endpoint is already held, so this click is treated as the
      // second endpoint.
      if (CurrentAction == CurrentEditorAction.DefineLine || _CurrentSelectedIOElement != null)
      {
        await HandleSecondIOElementSelected(ioElementParent, ioElement);
      }
      else
      {
        // First IOElement selected
        await ResetActionStatus(true, true, true);

        // Both the element and its parent are stored so that the second click can compare its
        // container and connector type against them.
        ioElement.CurrentlySelected = true;
        _CurrentSelectedIOElement = ioElement;
        _CurrentlySelectedIOElementContainer = ioElementParent;

        // Next action can be an attempt to connect a second IO Element (or removing the current one)
        CurrentAction = CurrentEditorAction.DefineLine;

        // Shows the hint that a second IO is expected. ResetActionStatus hides it again through
        // SendEditorMessage(false).
        SendEditorMessage(true, EditorMessageType.WaitForSecondIO);

        // Sets _SkipNextMouseUp so the mouse-up that ends this click is flagged to be skipped.
        SkipNextMouseUp();
      }
    }
  }

  /// <summary>
  /// The checks run in a fixed order. The same-container check comes first, so clicking the very
  /// same element again reaches double-click handling rather than the same-type toast, which it
  /// would otherwise hit because an element always matches its own type.
  /// </summary>
  private async Task HandleSecondIOElementSelected(
    IIOElementContainer ioElementParent,
    IOElement ioElement)
  {
    // no connection between the same item
    if (Equals(_CurrentlySelectedIOElementContainer, ioElementParent))
    {
      // if the user doubleclicks on a selected IO Element
      bool doubleClickHandled = await HandleConnectorDoubleClick(ioElementParent, ioElement);
      // True only when the exact stored element was clicked again. A different element on the same
      // macro falls through to the toast, and the selection and DefineLine action stay as they
      // were.
      if (doubleClickHandled)
        return;

      // doubleclick isn't handled so we display a toast message
      ShowToast("Cannot connect inputs/outputs from the same macro");
      return;
    }

    // The user tries to connect the same type of connector input/output
    if (Equals(
          _CurrentSelectedIOElement?.IOElementType,
          ioElement.GetIOElementType()))
    {
      // Example: an output is held and another output is clicked. The stored IOElementType equals
      // the new element's type, so a toast is shown and the selection is kept.
      ShowToast("Cannot connect same type of connectors");
      return;
    }

    // When the result holds its second case, the method returns before redrawing lines and keeps
    // the current selection and action unchanged.
    var addConnectionResult = await TryAddConnection(
        _CurrentSelectedIOElement,
        ioElement);

    if (addConnectionResult.IsT1)
      return;

    // Redraws the lines so the new connection appears.
    UpdateLines();

    // Using the Hotkey to hold the connected IO Element
    bool ctrlPressed = WPF.Business.HotkeyHelper.CtrlPressed();
    // With Ctrl held, the first element and the DefineLine action stay, so it can be connected to
    // several elements in a row. Without Ctrl, both endpoints are unmarked and the action returns
    // to None.
    if (!ctrlPressed)
    {
      // Null-checked because this path can be reached through the DefineLine action alone, with no
      // element stored.
      if (_CurrentSelectedIOElement != null)
        _CurrentSelectedIOElement.CurrentlySelected = false;
      ioElement.CurrentlySelected = false;

      await ResetActionStatus(true, true, true);
    }

    // Runs in both the Ctrl and non-Ctrl cases.
    SkipNextMouseUp();
    
    await Task.CompletedTask;
  }

  /// <summary>
  /// A double click here is a second selection of the same stored element instance, not a timing
  /// check. Settings open only for MacroItem or CustomVisuMacroItem parents. The reset that follows
  /// passes clearFlyout false, so a flyout that was just opened stays visible.
  /// </summary>
  private async Task<bool> HandleConnectorDoubleClick(
    IIOElementContainer ioElementParent,
    IIOElement ioElement)
  {
    // Double-clicking on a connector usually opens the settings
    if (!Equals(_CurrentSelectedIOElement, ioElement))
      // The user did not double-click on the same IOElement - no double-click action is performed
      return false;

    Trace.TraceInformation("The same input connector has been double clicked");

    // open settings
    if (ioElementParent is MacroItem
        || ioElementParent is CustomVisuMacroItem)
    {
      // Uses the IIOElement overload, which builds the IO element settings flyout.
      await ShowItemSettingsInFlyout(ioElement);
    }
    
    // previously selected line
    await ResetActionStatus(true, true, true, false);
    // Returns true even when the parent type opened no settings, so the caller shows no toast.
    SkipNextMouseUp();

    return true;
  }

  /// <summary>
  /// The count comes from _CurrentlySelectedItems. For example, with 3 items selected the message
  /// reads "3 items and their connections will be deleted". The negative button gets focus, and the
  /// caller acts on the returned result.
  /// </summary>
  private async Task<YesNoCancelDialogResult> AskUserForItemDeletionConfirmation()
  {
    int itemCount = _CurrentlySelectedItems.Count;
    string title = "Are you sure?";
    string message = $"{itemCount} items and their connections will be deleted. Do you want to continue?";
    string messageIdentifier = "macroeditor_remove_items_and_connections_confirmation";
    YesNoCancelMessageResults result = await DialogService.SendYesNoCancelRequest(
      title,
      message,
      messageIdentifier,
      YesNoCancelDialogButtonFocus.Negative,
      true);
    return result.Result;
  }

  /// <summary>
  /// Same dialog pattern as the item deletion prompt, but without a count.
  /// </summary>
  private async Task<YesNoCancelDialogResult> AskUserForAllConnectionDeletionConfirmation()
  {
    string title = "Are you sure?";
    string message = "This action will remove all connected lines for each item. Do you want to continue?";
    string messageIdentifier = "macroeditor_remove_all_connections_confirmation";
    YesNoCancelMessageResults result = await DialogService.SendYesNoCancelRequest(
      title,
      message,
      messageIdentifier,
      YesNoCancelDialogButtonFocus.Negative,
      true);
    return result.Result;
  }
  #endregion

  #region Flyout Display
  /// <summary>
  /// Returns early in ViewOnly mode or when the same item is already displayed. Otherwise all
  /// flyouts are closed, with their delays awaited, before a settings control matching the item's
  /// runtime type is built. An item of any other type leaves FlyoutControl as reset by
  /// ClearItemFlyout and ShowItemFlyout false, so nothing opens.
  /// </summary>
  private async Task ShowItemSettingsInFlyout(EditorItemBase item)
  {
    // Editor is in Simulation Mode - no editing allowed
    if (CurrentMode == CurrentEditorMode.ViewOnly)
      // No flyout is shown
      return;

    // Don't do anything if the user tries to show the same flyout again
    if (FlyoutControl is EditorItemSettingsBase oldFlyoutControl
        && oldFlyoutControl.IsItemCurrentlyDisplayed(item))
    {
      return;
    }

    // Close old flyout - but wait a bit for the next flyout to show up
    await ClearOpenFlyouts();

    // DataKonfig settings receive SiMonCache and DialogService, while the macro settings below
    // receive ControlMessenger instead.
    if (item is DataKonfigItem dkItem)
    {
      FlyoutControl = new DataKonfigItemSettings(
        SiMonCache,
        EditorCache,
        DialogService,
        dkItem);
      ShowItemFlyout = true;
      SendActivity("Settings opened for DataKonfig Item: " + dkItem.ListName);
    }
    else if (item is MacroItem macroItem)
    {
      FlyoutControl = new MacroItemSettings(
        EditorCache,
        ControlMessenger,
        macroItem);
      ShowItemFlyout = true;
      SendActivity("Settings opened for Macro Item: " + macroItem.ListName);
    }
    else if (item is CustomVisuMacroItem customMacroItem)
    {
      // Custom visu macro items reuse MacroItemSettings.
      FlyoutControl = new MacroItemSettings(
        EditorCache,
        ControlMessenger,
        customMacroItem);
      ShowItemFlyout = true;
      SendActivity("Settings opened for custom Macro Item: " + customMacroItem.ListName);
    }
    else if (item is IOElement ioItem)
    {
      FlyoutControl = new IOElementItemSettings(
        EditorCache,
        DialogService,
        ioItem);
      ShowItemFlyout = true;

      // The activity text is chosen by concrete element class. Any other IOElement subtype gets
      // the generic label.
      if (ioItem is CustomInputElement
          || ioItem is InputElement)
        SendActivity("Settings opened for input element: " + ioItem.Name);
      else if (ioItem is CustomOutputElement
          || ioItem is OutputElement)
        SendActivity("Settings opened for ouput element: " + ioItem.Name);
      else
        SendActivity("Settings opened for IO element: " + ioItem.Name);
    }
    else if (item is TextAnnotationItem textAnnotationItem)
    {
      FlyoutControl = new TextAnnotationItemSettings(EditorCache, DialogService, textAnnotationItem);
      ShowItemFlyout = true;
      SendActivity("Settings opened for text annotation item");
    }

    // Handlers are attached only when a settings control was built. ClearItemFlyout detaches them
    // when the flyout is replaced.
    if (FlyoutControl is EditorItemSettingsBase flyoutControl)
      AddFlyoutHandler(flyoutControl);
  }

  /// <summary>
  /// Only a concrete IOElement gets a flyout. Unlike the EditorItemBase overload there is no
  /// same-item check, so a repeated double click closes and rebuilds the flyout.
  /// </summary>
  private async Task ShowItemSettingsInFlyout(IIOElement item)
  {
    // Editor is in Simulation Mode - no editing allowed
    if (CurrentMode == CurrentEditorMode.ViewOnly)
      return;

    if (item is IOElement ioItem)
    {
      await ClearOpenFlyouts();
      FlyoutControl = new IOElementItemSettings(
        EditorCache,
        DialogService,
        ioItem);
      ShowItemFlyout = true;

      if (ioItem is CustomInputElement
          || ioItem is InputElement)
        SendActivity("Settings opened for input element: " + ioItem.Name);
      else if (ioItem is CustomOutputElement
          || ioItem is OutputElement)
        SendActivity("Settings opened for ouput element: " + ioItem.Name);
      else
        SendActivity("Settings opened for IO element: " + ioItem.Name);

      if (FlyoutControl is EditorItemSettingsBase flyoutControl)
        AddFlyoutHandler(flyoutControl);
      return;
    }
  }

  /// <summary>
  /// Each of the three flyout events is added once, when the control is created.
  /// </summary>
  private void AddFlyoutHandler(EditorItemSettingsBase flyoutControl)
  {
    flyoutControl.ItemSaved += Flyout_ItemSavedHandler;
    flyoutControl.ToastMessage += Flyout_ToastMessageHandler;
    flyoutControl.CloseRequest += Flyout_CloseRequestHandler;
  }

  /// <summary>
  /// Counterpart of AddFlyoutHandler. Once it runs, events from the replaced control no longer
  /// reach the workspace.
  /// </summary>
  private void RemoveFlyoutHandler(EditorItemSettingsBase flyoutControl)
  {
    flyoutControl.ItemSaved -= Flyout_ItemSavedHandler;
    flyoutControl.ToastMessage -= Flyout_ToastMessageHandler;
    flyoutControl.CloseRequest -= Flyout_CloseRequestHandler;
  }

  /// <summary>
  /// Senders that are not settings controls are ignored. For IO elements, reactions depend on which
  /// property names appear in SavedProperties.
  /// </summary>
  private void Flyout_ItemSavedHandler(
    object sender,
    SettingsFlyoutSaveEventArgs e)
  {
    if (sender is not EditorItemSettingsBase)
      return;

    if (e.SavedItem is IOElement ioElement)
    {
      // Switching to FixValue removes every line attached to the element. GetConnectionsIfExist
      // returns pairs of a connection and a possibly null line, and only the lines are passed to
      // RemoveConnections.
      if (e.SavedProperties.Contains("MetaValueInputType"))
      {
        // When the meta input type becomes FixValue, every line attached to the element is
        // removed.
        if (ioElement.MetaValueInputType == MetaValueInputType.FixValue)
        {
          List<Tuple<IOConnection, EditorLine?>> connections = GetConnectionsIfExist(ioElement);
          if (connections.Count > 0)
          {
            RemoveConnections(connections.ConvertAll(x => x.Item2));
          }
        }
      }

      // A position change on a macro's IO reorders the IOs through the command when CanExecute
      // allows it. UpdateLayout then runs so connector positions, which are read via
      // TransformToAncestor, are current before UpdateLines recomputes the line endpoints.
      if (e.SavedProperties.Contains("Position")
          && ioElement.IOParent is MacroItem macroItem)
      {
        var reorderCommand = macroItem.ReorderIOsCommand;
        if (reorderCommand.CanExecute(null))
          reorderCommand.Execute(null);
        UpdateLayout();
        UpdateLines();
      }

    }

    // Shown for every saved item from a settings control, including non-IO items.
    ShowToast("Item settings have been saved");
  }

  private void Flyout_ToastMessageHandler(object sender, string message)
  {
    if (sender is not EditorItemSettingsBase)
      return;

    ShowToast(message);
  }

  /// <summary>
  /// Closes only the item flyout. The workspace and messenger flyouts are left alone.
  /// </summary>
  private async void Flyout_CloseRequestHandler(object sender, System.EventArgs e)
  {
    await ClearItemFlyout();
  }
  #endregion

  #region Editor Action
  /// <summary>
  /// Staying in the same action is always allowed, and from None any action is allowed. DefineLine
  /// and MoveLine may only go back to None. DragItem and DeleteLine may go to None or
  /// DragSelection. DragSelection may go to None, DragItem, DefineLine or DeleteLine. Example:
  /// DefineLine to DragItem returns false. Any other current action returns false.
  /// </summary>
  private bool IsActionChangePossible(CurrentEditorAction nextAction)
  {
    CurrentEditorAction currentAction = CurrentAction;

    if (currentAction == nextAction)
      return true;

    return currentAction switch
    {
      CurrentEditorAction.None =>
        true,
      CurrentEditorAction.DragItem =>
        nextAction switch
        {
          CurrentEditorAction.None => true,
          CurrentEditorAction.DragSelection => true,
          _ => false,
        },
      CurrentEditorAction.DefineLine =>
        nextAction is CurrentEditorAction.None,
      CurrentEditorAction.MoveLine =>
        nextAction is CurrentEditorAction.None,
      CurrentEditorAction.DeleteLine =>
        nextAction switch
        {
          CurrentEditorAction.None => true,
          CurrentEditorAction.DragSelection => true,
          _ => false,
        },
      CurrentEditorAction.DragSelection =>
        nextAction switch
        {
          CurrentEditorAction.None => true,
          CurrentEditorAction.DragItem => true,
          CurrentEditorAction.DefineLine => true,
          CurrentEditorAction.DeleteLine => true,
          _ => false,
        },
      _ => false,
    };
  }

  /// <summary>
  /// Only sets the flag; another handler reads it.
  /// </summary>
  private void SkipNextMouseUp() =>
    _SkipNextMouseUp = true;

  /// <summary>
  /// Each flag clears one piece of state. The action returns to None only when all three selection
  /// flags are true, and clearFlyout does not affect this. Example: (true, true, true, false)
  /// resets the action but keeps the flyout. The editor message is hidden in every case.
  /// </summary>
  private async Task ResetActionStatus(
    bool clearSelectedItems = true,
    bool clearIOSelection = true,
    bool clearSelectedLine = true,
    bool clearFlyout = true)
  {
    if (clearSelectedItems)
      ClearSelectedItems(false);

    if (clearIOSelection)
      ClearIOSelection();

    if (clearSelectedLine)
      ClearSelectedLine();

    if (clearFlyout)
      await ClearOpenFlyouts();

    if (clearSelectedItems & clearIOSelection & clearSelectedLine)
      ResetEditorAction();

    // Disable Line Reminder Information
    SendEditorMessage(false);
  }

  /// <summary>
  /// Resets Action to None
  /// </summary>
  private void ResetEditorAction()
  {
    CurrentAction = CurrentEditorAction.None;
  }

  private void ClearIOSelection()
  {
    // The container is dropped first, then the element is unmarked so it no longer shows as
    // selected.
    _CurrentlySelectedIOElementContainer = null;

    if (_CurrentSelectedIOElement is not null)
    {
      _CurrentSelectedIOElement.CurrentlySelected = false;
    }
    _CurrentSelectedIOElement = null;
  }

  private void ClearSelectedLine()
  {
    if (_SelectedLine == null)
      return;

    // The line is set back to Idle before its reference is dropped, so it does not keep a selected
    // status.
    _SelectedLine.SetStatus(EditorItemStatus.Idle);
    _SelectedLine = null;
  }

  /// <summary>
  /// Closes the item flyout, the workspace settings flyout, then the messenger settings flyouts, in
  /// that order. The last step always waits 50 ms, so this takes at least 50 ms and up to about 150
  /// ms.
  /// </summary>
  private async Task ClearOpenFlyouts()
  {
    // Wait for flyout closing
    await ClearItemFlyout();
    await ClearWorkspaceSettingsFlyout();
    await ClearSettingsFlyouts();
  }

  /// <summary>
  /// Waits 50 ms only if the flyout was shown. It then cleans up the control, detaches its handlers
  /// and replaces FlyoutControl with a new instance, so later EditorItemSettingsBase checks fail
  /// until a new flyout is built.
  /// </summary>
  private async Task ClearItemFlyout()
  {
    if (ShowItemFlyout)
    {
      ShowItemFlyout = false;
      await Task.Delay(50);
    }
    if (FlyoutControl is EditorItemSettingsBase flyout)
      flyout.CleanUp();
    RemoveFlyoutHandler(FlyoutControl);
    FlyoutControl = new();
  }

  /// <summary>
  /// Opens search through the messenger and is not allowed in ViewOnly mode. The short delay
  /// mirrors the other flyout helpers.
  /// </summary>
  public async Task OpenSearchFlyout()
  {
    if (CurrentMode == CurrentEditorMode.ViewOnly)
      return;

    MacroEditorV2.Messages.MessengerExtensions.OpenSearch(ControlMessenger);
    await Task.Delay(50); // Short pause before a new flyout is opened
  }

  /// <summary>
  /// Automatically closes item settings flyout and search flyout
  /// </summary>
  private async Task ClearSettingsFlyouts()
  {
    // Broadcasts a close request through the messenger rather than touching a control directly.
    MacroEditorV2.Messages.MessengerExtensions.CloseSettingsFlyouts(ControlMessenger);
    await Task.Delay(50); // Short pause before a new flyout is opened
  }

  /// <summary>
  /// Does nothing if the flyout is already shown or the editor is ViewOnly.
  /// </summary>
  private async Task OpenWorkspaceSettingsFlyout()
  {
    // Don't do anything if the user tries to show the same flyout again
    if (ShowWorkspaceSettingsFlyout
        || CurrentMode == CurrentEditorMode.ViewOnly)
    {
      return;
    }

    ShowWorkspaceSettingsFlyout = true;
    await Task.Delay(50);
  }

  private async Task ClearWorkspaceSettingsFlyout()
  {
    if (!ShowWorkspaceSettingsFlyout)
      return;

    ShowWorkspaceSettingsFlyout = false;
    await Task.Delay(50);
  }
  #endregion

  #region Mouse Actions
  /// <summary>
  /// The connector point serves as the offset, so the result is the connector's position in
  /// ContentGrid coordinates.
  /// </summary>
  private Point GetRelativePosition(IOElement io) =>
    GetRelativePosition(io, io.GetIOConnectorPoint());

  /// <summary>
  /// Gets Position based on global grid and item offset
  /// </summary>
  /// <param name="item"></param>
  /// <param name="offset"></param>
  /// <returns>New updated position</returns>
  private Point GetRelativePosition(EditorItemBase item, Point offset = new())
  {
    // An item that is not loaded cannot be transformed into ContentGrid coordinates, so the offset
    // alone is returned, as if the item sat at 0,0.
    if (!item.IsLoaded)
    {
      Trace.TraceInformation($"{item.GetType().Name} ({item.ListName}) is not loaded yet!");
      Trace.TraceInformation($"Logical parent: {item.Parent}");
      return offset;
    }

    // Takes the item's top-left in ContentGrid coordinates and adds the offset. Example: item at
    // (100, 40) with connector offset (5, 12) gives (105, 52).
    Point result = item.TransformToAncestor(ContentGrid)
                       .Transform(new Point(0, 0));
    return AddOffsetToPoint(result, offset);
  }

  private static Point AddOffsetToPoint(Point source, Point offset)
  {
    return new Point(source.X + offset.X, source.Y + offset.Y);
  }

  private bool IsMouseOverSelectionBorder(Point currentMousePosition)
  {
    // Tests only the selection border layer, not the items in ContentGrid.
    IInputElement? hitResult = SelectionBorderContainer.InputHitTest(
      currentMousePosition);

    return hitResult != null;
  }

  private bool IsMouseOverEditorItem(Point currentMousePosition)
  {
    // The selection border layer is tested first and ContentGrid only if it returns nothing.
    IInputElement? hitResult = SelectionBorderContainer.InputHitTest(
      currentMousePosition) ?? ContentGrid.InputHitTest(
      currentMousePosition);

    // A Grid tagged "Container" counts as empty background, not as an item.
    if (hitResult is Grid grid
        && grid.Tag is string tag
        && string.Equals("Container", tag))
      return false;

    return hitResult != null;
  }

  private bool IsMouseOverLine(Point currentMousePosition, out EditorLine? hoveredLine)
  {
    // Returns the first line in dictionary order whose IsHitByPoint succeeds, so that order
    // decides between overlapping lines.
    foreach (EditorLine line in _LineDictionary.Key2s)
    {
      if (!line.IsHitByPoint(currentMousePosition))
        continue;

      hoveredLine = line;
      return true;
    }
    hoveredLine = null;
    return false;
  }

  public static Rect GetRect(EditorWorkspaceItem item)
  {
    // Items are positioned by their margin. Example: margin (200, 80) with size 120x60 gives a
    // rect spanning 200 to 320 and 80 to 140.
    Thickness margin = item.Margin;
    double x = margin.Left;
    double y = margin.Top;
    double width = item.ActualWidth;
    double height = item.ActualHeight;
    Rect result = new (x, y, width, height);

    return result;
  }

  private Point UpdateItemPosition(
    EditorItemBase item,
    Point position,
    bool centerItemAroundMouse = true,
    bool enableSnapping = true)
  {
    double x, y;
    if (centerItemAroundMouse)
    {
      // Example: position (300, 200) with an item 100x40 gives a margin of (250, 180).
      x = position.X - (item.ActualWidth / 2);
      y = position.Y - (item.ActualHeight / 2);
    }
    else
    {
      x = position.X;
      y = position.Y;
    }

    bool shiftPressed = WPF.Business.HotkeyHelper.ShiftPressed();
    // Snapping requires the workspace setting and the argument to both be true, with Shift not
    // held. The snap point is computed from the raw position, not the centered one, and replaces
    // it.
    if (EnableSnapping && !shiftPressed && enableSnapping)
    {
      Point result = GetSnappingPoint(position);
      x = result.X;
      y = result.Y;
    }

    item.Margin = new Thickness(
      x,
      y,
      0, 0);

    return new Point(x, y);
  }

  private bool CheckIfPositionIsWithinContentGrid(Point position)
  {
    double width = ContentGrid.ActualWidth;
    double height = ContentGrid.ActualHeight;

    // The low edges are exclusive, so x or y equal to 0 counts as outside. The upper edges are
    // inclusive.
    return position.X > 0
      && position.X <= width
      && position.Y > 0
      && position.Y <= height;
  }

  /// <summary>
  /// Puts the item to the top layer.
  /// </summary>
  /// <param name="item">Item that shall be displayed on the top layer</param>
  /// <remarks>Position update should be handled by the calling function</remarks>
  private void PushItemToTop(EditorItemBase? item, bool storeDataAfterwards = false)
  {
    if (item == null)
      return;

    // Removing and re-adding the item moves it to the end of Children. At equal ZIndex, later
    // children render above earlier ones.
    ContentGrid.Children.Remove(item);
    ContentGrid.Children.Add(item);
  }
  #endregion

  #region Eraser
  public event EditorMessageEventHandler? EditorMessage;

  private void SendEditorMessage(bool setMessage, EditorMessageType? messageType = null)
  {
    // SetMessage false with a null type is used to hide the current message.
    EditorMessage?.Invoke(this, new EditorMessageEventArgs()
    {
      SetMessage = setMessage,
      MessageType = messageType,
    });
  }

  private void EnableEraserMouseFollower()
  {
    // The flag prevents subscribing twice. A null _ContentGridParent means no subscription is
    // made.
    if (_MouseFollowerIsEnabled)
      return;

    if (_ContentGridParent == null)
      return;

    _ContentGridParent.MouseMove += EraserMouseFollower;
    _MouseFollowerIsEnabled = true;
    TraceMessage("Eraser will now follow the mouse", MessagePriority.Trace);
  }

  private void DisableEraserMouseFollower()
  {
    if (!_MouseFollowerIsEnabled)
      return;

    if (_ContentGridParent == null)
      return;

    _ContentGridParent.MouseMove -= EraserMouseFollower;
    _MouseFollowerIsEnabled = false;
    TraceMessage("Eraser will now stop following the mouse", MessagePriority.Trace);
  }

  private void EraserMouseFollower(object sender, MouseEventArgs e)
  {
    var eraserWidth = 15d;
    // Although the handler is attached to the parent, the position is taken relative to
    // ContentGrid. Example: mouse at (100, 50) gives a margin of (85, 35).
    var currentPosition = e.GetPosition(ContentGrid);

    double marginLeft = currentPosition.X - eraserWidth;
    double marginTop = currentPosition.Y- eraserWidth;

    _Eraser.Margin = new Thickness(
      marginLeft,
      marginTop,
      0,
      0);
  }

  private void SetEraserActive()
  {
    // Only the fill brush changes; the mouse follower is enabled separately.
    EraserFillBrush = _ActiveEraserFillBrush;
  }

  private void SetEraserInactive()
  {
    EraserFillBrush = Brushes.Transparent;
  }
  #endregion

  public void ExpandContent()
  {
    // Step 1: Get all EditorWorkspaceItems
    List<EditorWorkspaceItem> items = ContentGrid.Children.OfType<EditorWorkspaceItem>().ToList();

    // Step 2 - get old min and max values and dimensions
    var (contentRect, xOffset, yOffset) = GetRectangleContainingItems(items);

    ExpandContent(items, contentRect, xOffset, yOffset);
  }

  /// <summary>
  /// Provided Offsets will be converted to their positive values.
  /// </summary>
  /// <param name="xOffset">Positive value</param>
  /// <param name="yOffset">Positive value</param>
  public void ExpandContent(
    List<EditorWorkspaceItem> items,
    Rect contentRect,
    double xOffset, double yOffset)
  {
    // Offsets are made positive, so items only ever shift right and down. Example: xOffset -40
    // becomes 40, and an item at margin left 10 moves to 50.
    xOffset = Math.Abs(xOffset);
    yOffset = Math.Abs(yOffset);

    // Step 3 - shift items in corpus to "0,0"
    foreach (EditorWorkspaceItem item in items)
    {
      Point newPoint = new(
        item.Margin.Left + xOffset,
        item.Margin.Top + yOffset);

      item.Margin = new Thickness(
        newPoint.X,
        newPoint.Y,
        0, 0);
      // The cache and the selection dictionary receive the same new point so both stay consistent
      // with the margin.
      EditorCache.UpdateItemPosition(item, newPoint);
      if (_CurrentlySelectedItems.ContainsKey(item))
        _CurrentlySelectedItems[item] = newPoint;
    }

    // Step 4 - update selectionrange, if it exists
    UpdateSelectionBorderPositionRelative(xOffset, yOffset);

    // Step 5 - expand canvas
    switch (WorkspaceDimensionMode)
    {
      // Sizing depends on WorkspaceDimensionMode. A mode not listed leaves the canvas size
      // unchanged.
      case WorkspaceDimensionMode.Dynamic:
        ExpandContentDynamically(contentRect);
        break;

      case WorkspaceDimensionMode.DynamicDinA4:
        ExpandContentDynamicallyDinA4(contentRect);
        break;

      case WorkspaceDimensionMode.Fixed:
        ExpandContentToManualValues();
        break;
    }
  }
}
