/*
 * Keeps a floating preview of one or more editor items that follows the mouse over the active
 * workspace until the items are dropped onto it. Selection messages arrive through the Receive
 * methods, which check that the active workspace is the one held by the registered manager, then
 * ask the item creation service to build items and put them into CurrentPreviewItems. Commands
 * move the preview with the mouse, draw or remove a snapping outline sized from the items, and
 * drop the items into the workspace stacked vertically at the mouse position.
 * RegisterWorkspaceManager must be called first, since message handling and dropping compare
 * against that manager's current workspace.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Models;
using PelroVan.WPF.Business;
using PelroVan.WPF.MacroEditorV2.Controls;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Services;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public partial class PreviewLayerViewModel : ObservableRecipient, IPreviewLayerViewModel,
        IRegisterWorkspaceManager,
        IRecipient<DatakonfigPreviewItemSelectedMessage>,
        IRecipient<DatakonfigsPreviewItemSelectedMessage>,
        IRecipient<MacroTemplatePreviewItemSelectedMessage>,
        IRecipient<TextAnnotationPreviewItemSelectedMessage>
    {
        /// <summary>
        /// Use a bit offset, so the mouse is not directly over the preview item to avoid showing wrong contextmenu for dropping the item
        /// </summary>
        private const double _MouseClickOffset = 10;

        /// <summary>
        /// Builds the editor items shown in the preview from data configurations, macro templates
        /// and text annotations.
        /// </summary>
        private readonly IEditorItemCreationService _EditorItemCreationService;
        /// <summary>
        /// Supplies the active workspace manager, whose current workspace is the target of most
        /// preview operations.
        /// </summary>
        private readonly IEditorWorkspaceService _EditorWorkspaceService;

        /// <summary>
        /// The mouse position shifted by _MouseClickOffset on both axes.
        /// </summary>
        [ObservableProperty]
        private Point _CurrentPreviewPosition;

        /// <summary>
        /// Cleared before each new selection is added, so it only holds the latest selection.
        /// </summary>
        [ObservableProperty]
        private ObservableCollection<IEditorWorkspaceItem> _CurrentPreviewItems = new();

        /// <summary>
        /// Set by AddItemToPreviewLayer and AddItemsToPreviewLayer, cleared by ResetPreview.
        /// </summary>
        [ObservableProperty]
        private bool _IsPreviewLayerVisible = false;

        public PreviewLayerViewModel(IEditorItemCreationService editorItemCreationService,
            IEditorWorkspaceService editorWorkspaceService, IMessenger messenger) : base(messenger)
        {
            // Activating the recipient registers the IRecipient handlers with the messenger;
            // without it no selection message would reach this view model.
            IsActive = true;

            _EditorItemCreationService = editorItemCreationService;
            _EditorWorkspaceService = editorWorkspaceService;
        }

        #region Manage workspace

        /// <summary>
        /// Stays null until RegisterWorkspaceManager runs, and IsActiveWorkspaceOurCurrentWorkspace
        /// then returns false, so messages and drops are ignored.
        /// </summary>
        public IEditorWorkspaceManager? WorkspaceManager { get; private set; }

        public void RegisterWorkspaceManager(IEditorWorkspaceManager workspaceManager)
        {
            WorkspaceManager = workspaceManager;
        }

        #endregion Manage workspace

        #region Manage preview layer

        /// <summary>
        /// Replaces any earlier preview with this one item and closes open flyouts. It then places
        /// the preview at the current mouse position. Nothing changes when no workspace is active.
        /// </summary>
        [RelayCommand]
        private void AddItemToPreviewLayer(IEditorWorkspaceItem item)
        {
            var currentWorkspace = GetActiveWorkspace();
            if (currentWorkspace is null)
                return;

            IsPreviewLayerVisible = true;
            CurrentPreviewItems.Clear();

            CurrentPreviewItems.Add(item);

            CloseFlyouts();
            var mousePos = currentWorkspace.GetMousePosition();
            UpdatePreviewPosition(currentWorkspace, mousePos.ToPoint());
        }

        /// <summary>
        /// Works like AddItemToPreviewLayer for several items. An empty list still shows the layer,
        /// and a width and height of 0 are passed to the snapping outline.
        /// </summary>
        [RelayCommand]
        private void AddItemsToPreviewLayer(List<IEditorWorkspaceItem> items)
        {
            var currentWorkspace = GetActiveWorkspace();
            if (currentWorkspace is null)
                return;

            IsPreviewLayerVisible = true;
            CurrentPreviewItems.Clear();

            foreach (IEditorWorkspaceItem item in items)
            {
                CurrentPreviewItems.Add(item);
            }

            CloseFlyouts();
            var mousePos = currentWorkspace.GetMousePosition();
            UpdatePreviewPosition(currentWorkspace, mousePos.ToPoint());
        }

        /// <summary>
        /// Re-reads the mouse position from the active workspace, then moves the preview and its
        /// snapping outline to match it.
        /// </summary>
        [RelayCommand]
        private void UpdatePreviewItemPosition()
        {
            var currentWorkspace = GetActiveWorkspace();
            if (currentWorkspace is null)
                return;

            var mousePos = currentWorkspace.GetMousePosition();
            UpdatePreviewPosition(currentWorkspace, mousePos.ToPoint());
        }

        /// <summary>
        /// The outline is as wide as the widest item and as tall as all heights summed, because
        /// dropped items are stacked vertically. For example, items of 100x40 and 80x60 give an
        /// outline of 100 by 100.
        /// </summary>
        private void UpdatePreviewPosition(IEditorWorkspace workspace, Point position)
        {
            CurrentPreviewPosition = new Point(position.X + _MouseClickOffset, position.Y + _MouseClickOffset);

            double totalHeight = 0;
            double maxItemWidth = 0;
            foreach (IEditorWorkspaceItem item in CurrentPreviewItems)
            {
                if (item.ItemWidth > maxItemWidth)
                    maxItemWidth = item.ItemWidth;

                totalHeight += item.ItemHeight;
            }

            // Holding Shift turns snapping off for this move only. The outline is removed instead
            // of drawn.
            bool shiftPressed = HotkeyHelper.ShiftPressed();
            if (workspace.EnableSnapping && !shiftPressed)
            {
                workspace.DrawSnappingPreview(maxItemWidth, totalHeight);
            }
            else
            {
                workspace.RemoveSnappingPreview();
            }
        }

        /// <summary>
        /// Drops the previewed items at the mouse position relative to ContentGrid, each below the
        /// one before. A start Y of 50 with heights 40 and 60 places them at Y 50 and 90. Without
        /// Ctrl, the preview is reset, the items themselves are added and the flyout for the last
        /// item's type opens. With Ctrl, clones are added and the preview stays, so the same items
        /// can be dropped again.
        /// </summary>
        [RelayCommand]
        private void AddItemsFromPreviewLayerToWorkspace()
        {
            // Requires the concrete EditorWorkspace, because ContentGrid and AddWorkspaceItem are
            // only used through that type.
            if (!IsActiveWorkspaceOurCurrentWorkspace(out IEditorWorkspace? workspace)
                || workspace is not EditorWorkspace editorWorkspace)
                return;

            bool ctrlPressed = HotkeyHelper.CtrlPressed();

            //Open the context menu of the last added item again
            EditorItemFlyoutMenuType flyoutMenuType = EditorItemFlyoutMenuType.Variables;

            // The copy is needed because ResetPreview below clears CurrentPreviewItems before the
            // loop runs.
            List<IEditorWorkspaceItem> items = CurrentPreviewItems.ToList();

            //Do not reset the preview layer if the Ctrl key is pressed
            if (!ctrlPressed)
                ResetPreview();

            var position = Mouse.GetPosition(editorWorkspace.ContentGrid);
            foreach (IEditorWorkspaceItem item in items)
            {
                // Overwritten on each pass, so after the loop it holds the last item's flyout
                // type.
                flyoutMenuType = FlyoutMenuType(item);

                if (ctrlPressed)
                {
                    //Clone the item if the Ctrl key is pressed, so the item is still available
                    var clone = item.CreateClone(false);
                    // A null clone ends the whole drop. Clones already added stay in the workspace
                    // and later items are skipped.
                    if (clone is null)
                        return;

                    clone.UpdateVisuals();
                    editorWorkspace.AddWorkspaceItem(clone, position.ToPoint2D());

                    // The activity text names the original item, which has the same list name as
                    // its clone.
                    SendWorkspaceSpecificActivity(item);
                }
                else
                {
                    editorWorkspace.AddWorkspaceItem(item, position.ToPoint2D());
                    SendWorkspaceSpecificActivity(item);
                }

                // Shifts the next item down by this item's height so that dropped items do not
                // overlap.
                position.Y += item.ItemHeight;
            }

            if (!ctrlPressed)
                OpenItemSelectionFlyout(flyoutMenuType);
        }

        /// <summary>
        /// Logs an activity line that names the item's list where the type has one. Types not
        /// listed here get a generic text.
        /// </summary>
        private void SendWorkspaceSpecificActivity(IEditorWorkspaceItem item)
        {
            if (item is MacroItem macroItem)
            {
                SendActivity($"Add Macro to workspace {macroItem.ListName}", MessagePriority.Default);
            }
            else if (item is CustomVisuMacroItem customVisuMacroItem)
            {
                SendActivity($"Add Macro to workspace {customVisuMacroItem.ListName}", MessagePriority.Default);
            }
            else if (item is TextAnnotationItem)
            {
                SendActivity("Add text annotation item to workspace", MessagePriority.Default);
            }
            else if (item is DataKonfigItem dkItem)
            {
                SendActivity($"Add DataKonfig to workspace {dkItem.ListName}", MessagePriority.Default);
            }
            else
            {
                SendActivity("Add item to workspace", MessagePriority.Default);
            }
        }

        /// <summary>
        /// Wraps the text in an activity message and posts it on the shared messenger. If no
        /// priority is given, the default MessagePriority value is used.
        /// </summary>
        private void SendActivity(string text, MessagePriority priority = default)
        {
            var message = new AddMessageToEditorActivityMessage(text, priority);
            Messenger.Send(message);
        }

        /// <summary>
        /// Hides and clears the preview even when no workspace is active. The snapping outline can
        /// only be removed when a workspace exists.
        /// </summary>
        [RelayCommand]
        public void ResetPreview()
        {
            IsPreviewLayerVisible = false;
            CurrentPreviewItems.Clear();

            var currentWorkspace = GetActiveWorkspace();
            if (currentWorkspace is null)
                return;

            currentWorkspace.RemoveSnappingPreview();
        }

        /// <summary>
        /// Ignored unless the active workspace belongs to the registered manager. Otherwise the
        /// item is built asynchronously and shown as the preview.
        /// </summary>
        public async void Receive(DatakonfigPreviewItemSelectedMessage message)
        {
            if (!IsActiveWorkspaceOurCurrentWorkspace(out _))
                return;

            clsDataKonfig dk = message.Datakonfig;
            var isReadOnly = message.IsReadOnly;
            await AddDatakonfigToPreviewLayer(dk, isReadOnly);
        }

        /// <summary>
        /// Same check as for a single configuration, then builds all selected configurations into
        /// one stacked preview.
        /// </summary>
        public async void Receive(DatakonfigsPreviewItemSelectedMessage message)
        {
            if (!IsActiveWorkspaceOurCurrentWorkspace(out _))
                return;

            var dks = message.Datakonfigs;
            var isReadOnly = message.IsReadOnly;
            await AddDatakonfigsToPreviewLayer(dks, isReadOnly);
        }

        /// <summary>
        /// Builds a macro item from the selected template once the workspace check passes.
        /// </summary>
        public async void Receive(MacroTemplatePreviewItemSelectedMessage message)
        {
            if (!IsActiveWorkspaceOurCurrentWorkspace(out _))
                return;

            var template = message.Template;
            await AddMacroTemplateToPreviewLayer(template);
        }

        /// <summary>
        /// Creation here is synchronous, so unlike the other handlers nothing is awaited.
        /// </summary>
        public void Receive(TextAnnotationPreviewItemSelectedMessage message)
        {
            if (!IsActiveWorkspaceOurCurrentWorkspace(out _))
                return;

            AddTextAnnotationItemToPreviewLayer();
        }

        /// <summary>
        /// A null result is logged with the configuration name, and the current preview is left
        /// unchanged.
        /// </summary>
        private async Task AddDatakonfigToPreviewLayer(clsDataKonfig dk, bool isReadOnly)
        {
            IEditorWorkspaceItem? editorItem = await _EditorItemCreationService.CreateDatakonfigItem(dk, isReadOnly);
            if (editorItem is null)
            {
                Trace.TraceError("Failed to create dk item for preview layer: " + dk.sName);
                return;
            }

            AddItemToPreviewLayer(editorItem);
        }

        /// <summary>
        /// Items are created one after another. Failures are logged and skipped, so the preview
        /// shows only the successful ones. If every item fails, the layer is still shown empty.
        /// </summary>
        private async Task AddDatakonfigsToPreviewLayer(List<clsDataKonfig> dks, bool isReadOnly)
        {
            List<IEditorWorkspaceItem> workspaceItemsToAdd = new();
            foreach (clsDataKonfig dk in dks)
            {
                IEditorWorkspaceItem? editorItem = await _EditorItemCreationService.CreateDatakonfigItem(dk, isReadOnly);
                if (editorItem is null)
                {
                    Trace.TraceError("Failed to create dk item for preview layer: " + dk.sName);
                    continue;
                }

                workspaceItemsToAdd.Add(editorItem);
            }

            AddItemsToPreviewLayer(workspaceItemsToAdd);
        }

        /// <summary>
        /// A null result is logged with the template name, and the current preview is left
        /// unchanged.
        /// </summary>
        private async Task AddMacroTemplateToPreviewLayer(clsMacroVorlage template)
        {
            IEditorWorkspaceItem? editorItem = await _EditorItemCreationService.CreateMacroItem(template);
            if (editorItem is null)
            {
                Trace.TraceError("Failed to create template item for preview layer: " + template.sName);
                return;
            }    

            AddItemToPreviewLayer(editorItem);
        }

        /// <summary>
        /// A null result is logged, and the current preview is left unchanged.
        /// </summary>
        private void AddTextAnnotationItemToPreviewLayer()
        {
            IEditorWorkspaceItem? editorItem = _EditorItemCreationService.CreateTextAnnotationItem();
            if (editorItem is null)
            {
                Trace.TraceError("Failed to create text annotation item for preview layer");
                return;
            }

            AddItemToPreviewLayer(editorItem);
        }

        #endregion Manage preview layer

        #region Helper

        /// <summary>
        /// Checks if the active view is one of ours and if the current workspace set in the workspace manager is the one from the current view
        /// </summary>
        /// <param name="workspace">The workspace if the view is hold by us and the workspace is the current workspace set in the workspace manager</param>
        /// <returns>True if the workspace can be used, otherwise false</returns>
        private bool IsActiveWorkspaceOurCurrentWorkspace([NotNullWhen(true)] out IEditorWorkspace? workspace)
        {
            // Set to null first, so every false return leaves the out value null.
            workspace = null;

            var activeWorkspace = GetActiveWorkspace();
            if (activeWorkspace is null)
                return false;

            var currentWorkspace = WorkspaceManager?.CurrentWorkspace;
            if (currentWorkspace is null)
                return false;

            // Both are interface-typed, so this is a reference comparison. The workspace active in
            // the service must be the very instance held by the registered manager.
            if (activeWorkspace != currentWorkspace)
                return false;

            workspace = currentWorkspace;
            return true;
        }

        /// <summary>
        /// Gets the workspace from the workspace manager that is identified as the active workspace view
        /// </summary>
        private IEditorWorkspace? GetActiveWorkspace()
        {
            // Returns null when no manager is active or when that manager has no current
            // workspace.
            var currentManager = _EditorWorkspaceService.ActiveWorkspaceManager;
            if (currentManager is null)
                return null;

            return currentManager.CurrentWorkspace;
        }

        private void OpenItemSelectionFlyout(IEditorWorkspaceItem item)
        {
            EditorItemFlyoutMenuType flyoutMenuType = FlyoutMenuType(item);
            OpenItemSelectionFlyout(flyoutMenuType);
        }

        private void OpenItemSelectionFlyout(EditorItemFlyoutMenuType menuType)
        {
            // Empty stands for an item type with no matching flyout, so nothing opens.
            if (menuType == EditorItemFlyoutMenuType.Empty)
                return;

            var currentManager = _EditorWorkspaceService.ActiveWorkspaceManager;
            if (currentManager is null)
                return;

            currentManager.OpenItemSelectionFlyout(menuType);
        }

        private void CloseFlyouts()
        {
            var currentManager = _EditorWorkspaceService.ActiveWorkspaceManager;
            if (currentManager is null)
                return;

            currentManager.CloseFlyouts();
        }

        /// <summary>
        /// Arms are tested from top to bottom, so CustomVisuMacroItem is matched before MacroItem.
        /// Both map to Functions, and any type not listed gets Empty.
        /// </summary>
        private static EditorItemFlyoutMenuType FlyoutMenuType(IEditorWorkspaceItem item) => item switch
        {
            DataKonfigItem => EditorItemFlyoutMenuType.Variables,
            CustomVisuMacroItem => EditorItemFlyoutMenuType.Functions,
            MacroItem => EditorItemFlyoutMenuType.Functions,
            TextAnnotationItem => EditorItemFlyoutMenuType.Annotations,
            _ => EditorItemFlyoutMenuType.Empty
        };

        #endregion Helper
    }
}
