/*
 * Handles an editor line closing by detaching its connection from the workspace and resetting
 * action status, and defines small records and a delegate used by the workspace. It also provides
 * UnloadedWorkspace, an IEditorWorkspace whose members do nothing or return empty defaults, so it
 * can stand in where no real workspace content exists.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media.TextFormatting;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Models;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Controls.Lines;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Extensions;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Models.Search;
using PelroVan.WPF.MacroEditorV2.Pathfinding;
using SiMon_Logging;

namespace PelroVan.WPF.MacroEditorV2.Controls;

public partial class EditorWorkspace : EditorItemBase, IEditorWorkspace
{
    /// <summary>
    /// Runs when an input line raises Close. Segmented lines first lose their UseSmartLinesProperty
    /// binding so they stop following the bound value. The handler then unsubscribes before
    /// removing the connection, so a repeated Close cannot remove it twice.
    /// </summary>
    private async void OnInputLineRemove(object sender, RoutedEventArgs e)
    {
        if (sender is StraightSegmentedEditorLine segmentedLine)
        {
            BindingOperations.ClearBinding(segmentedLine, StraightSegmentedEditorLine.UseSmartLinesProperty);
        }

        if (sender is EditorLine line)
        {
            line.Close -= OnInputLineRemove;
            RemoveConnection(line, true);
            // Runs after the connection is gone, so the status reset sees the workspace without
            // that line.
            await ResetActionStatus(true, true, true, true);
        }
    }

    /// <summary>
    /// Output-side counterpart of OnInputLineRemove, without any binding cleanup.
    /// </summary>
    private async void OnOutputLineRemove(object sender, RoutedEventArgs e)
    {
        if (sender is EditorLine line)
        {
            line.Close -= OnOutputLineRemove;
            RemoveConnection(line, true);
            await ResetActionStatus(true, true, true, true);
        }
    }

    /// <summary>
    /// Bundles a connection with the start point, end point and settings needed for one pathfinding
    /// request.
    /// </summary>
    public record ConnectionPathFindingParameter(IOConnection Connection, Point StartPoint, Point EndPoint, PathFindingSettings Settings);

    /// <summary>
    /// Pairs a connection with an input index and an output index so it can be reconnected later.
    /// </summary>
    public record ConnectionToRestore(IOConnection Connection, int InputIndex, int OutputIndex);

    /// <summary>
    /// T is contravariant, so a handler for a base message type can be used where a derived message
    /// type is expected.
    /// </summary>
    public delegate Task AsyncBusyMessageHandler<in T>(object sender, T message);
}

public class UnloadedWorkspace : UserControl, IEditorWorkspace
{
    /// <summary>
    /// Never raised by this class.
    /// </summary>
    public event EventHandler? FirstLoadingFinished;
    public bool EnableSnapping => false;

    /// <summary>
    /// Each read creates a new cache, so changes made through one read are not seen by the next.
    /// </summary>
    public EditorItemCache EditorCache => new();

    public CurrentEditorMode CurrentMode { get; set; }

    public bool IsActiveWorkspace { get; set; } = false;
    public bool IsGlobalWorkspace { get; set; } = false;

    public void AddWorkspaceItem(
    IEditorWorkspaceItem item,
    Point2D? presetPosition = null,
    bool centerItemAroundMouse = true,
    bool expandContent = false,
    bool addToCache = true,
    bool enableSnapping = true,
    bool updateSearch = true,
    bool updateSearchGridForPathFinding = true)
    {
    }

    public void BringInDefaultPosition()
    {
    }

    public void BringIntoView(IPlaceableEditorItem placeable)
    {
    }

    public void CleanUp()
    {
    }

    public void DrawSnappingPreview(double width, double height, Point2D? position = null, bool adjustForZoom = false)
    {
    }

    public async Task GenerateIOConnections(EditorItemCache editorCache, List<DataKonfigTriggerMacro> triggerMacros,
           ILogger? logger = null, IProgress<clsDateString>? progress = null)
    {
        // Awaiting a completed task finishes synchronously while keeping the async signature.
        await Task.CompletedTask;
    }

    public async Task<List<IEditorWorkspaceItem>> GenerateWorkspaceItems(EditorItemCache editorCache, clsCacheBase simonCache,
        IWebsocket socket, IEditorMacroSNameGenerator macroSNameGenerator,
        ILogger? logger = null, IProgress<clsDateString>? progress = null)
    {
        await Task.CompletedTask;
        // Returns an empty list, so callers receive no workspace items.
        return new List<IEditorWorkspaceItem>();
    }

    public Point2D GetMousePosition()
    {
        return new Point2D();
    }

    public async Task RemoveSelectedItems()
    {
        await Task.CompletedTask;
    }

    public void RemoveSnappingPreview()
    {
    }

    public void SetConnectionReferences(List<DataKonfigTriggerMacro> triggerMacros)
    {
    }

    public void SetItemReferences()
    {
    }

    public void SetReferences(List<DataKonfigTriggerMacro> triggerMacros)
    {
    }
}
