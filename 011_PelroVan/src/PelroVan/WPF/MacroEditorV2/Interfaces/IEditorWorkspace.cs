using SiMon_Classes;
using SiMon_Common.Models;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using Simon_MobileAppWebsocketVBHandler;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    /// <summary>
    /// The contract for a workspace that places items, draws them, connects their IO elements and
    /// builds its content from an editor cache.
    /// </summary>
    public interface IEditorWorkspace
    {
        /// <summary>
        /// Indicates whether this is the active workspace of a <see cref="EditorPageWrapper"></see>.
        /// Important for determining undo/redo operations and if connections should snap to a target.
        /// </summary>
        bool IsActiveWorkspace { get; set; }

        /// <summary>
        /// Distinguishes the global configuration workspace from page workspaces.
        /// </summary>
        bool IsGlobalWorkspace { get; set; }

        /// <summary>
        /// Read-only on the workspace. AddWorkspaceItem also takes its own enableSnapping argument
        /// for a single placement.
        /// </summary>
        bool EnableSnapping { get; }

        /// <summary>
        /// Gets <see cref="EditorItemCache"></see> assigned to the workspace.
        /// </summary>
        EditorItemCache EditorCache { get; }

        /// <summary>
        /// Event that signals that initial loading has finished and the workbench can be updated.
        /// </summary>
        event EventHandler FirstLoadingFinished;

        /// <summary>
        /// Defines the action on the workbench (e.g. dragging or connecting).
        /// </summary>
        CurrentEditorMode CurrentMode { get; set; }

        /// <summary>
        /// Draws the transformation values of a object that will be placed (or connection that will be established) as a marker.
        /// </summary>
        void DrawSnappingPreview(double width, double height, Point2D? position = null, bool adjustForZoom = false);

        /// <summary>
        /// Removes the transformation values of a object that is/was being placed as a marker from the workspace.
        /// </summary>
        void RemoveSnappingPreview();

        /// <summary>
        /// Adds an object to the workspace.
        /// </summary>
        void AddWorkspaceItem(IEditorWorkspaceItem item,
                              Point2D? presetPosition = null,
                              bool centerItemAroundMouse = true,
                              bool expandContent = false,
                              bool addToCache = true,
                              bool enableSnapping = true,
                              bool updateSearch = true,
                              bool updateSearchGridForPathFinding = true);

        /// <summary>
        /// Removes selected objects from workspace.
        /// </summary>
        Task RemoveSelectedItems();

        /// <summary>
        /// Generates and visualizes items on the workspace based of a given editor cache.
        /// </summary>
        Task<List<IEditorWorkspaceItem>> GenerateWorkspaceItems(EditorItemCache editorCache,
                                                                clsCacheBase simonCache,
                                                                IWebsocket socket,
                                                                IEditorMacroSNameGenerator macroSNameGenerator,
                                                                ILogger logger = null,
                                                                IProgress<clsDateString> progress = null);

        /// <summary>
        /// Adds connections between input and output elements that contain a identifier to the same datakonfig.
        /// </summary>
        Task GenerateIOConnections(EditorItemCache editorCache,
                                   List<DataKonfigTriggerMacro> triggerMacros,
                                   ILogger logger = null,
                                   IProgress<clsDateString> progress = null);

        /// <summary>
        /// Gets the current mouse position.
        /// </summary>
        Point2D GetMousePosition();

        /// <summary>
        /// Updates references in all element types.
        /// </summary>
        void SetReferences(List<DataKonfigTriggerMacro> triggerMacros);

        /// <summary>
        /// SetReferences covers both items and connections. These two allow either part to be
        /// refreshed on its own.
        /// </summary>
        void SetItemReferences();

        /// <summary>
        /// Needs the trigger macros, unlike SetItemReferences.
        /// </summary>
        void SetConnectionReferences(List<DataKonfigTriggerMacro> triggerMacros);

        /// <summary>
        /// Brings the clicked item into view by setting a offset for it's display position.
        /// </summary>
        void BringIntoView(IPlaceableEditorItem placeable);

        /// <summary>
        /// Brings back the screen view into all elements visible state.
        /// </summary>
        void BringInDefaultPosition();

        /// <summary>
        ///  Redraws all elements and sets their new position.
        /// </summary>
        void CleanUp();
    }
}
