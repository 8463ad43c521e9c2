using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.ReturnValues;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Model;
using PelroVan.WPF.MacroEditorV2.Pathfinding;
using System;
using System.Windows.Media;

namespace PelroVan.WPF.MacroEditorV2.Controls
{
    public partial class EditorWorkspace : EditorItemBase, IEditorWorkspace
    {
        [ObservableProperty]
        private CurrentEditorMode _CurrentMode;

        [ObservableProperty]
        private CurrentEditorAction _CurrentAction;

        [ObservableProperty]
        private double _WorkspaceHeight;

        [ObservableProperty]
        private double _WorkspaceWidth;

        [ObservableProperty]
        private double _ContentWidth;

        [ObservableProperty]
        private double _ContentHeight;

        [ObservableProperty]
        private double _ContentScale;

        [ObservableProperty]
        private double _ContentOffsetX;

        [ObservableProperty]
        private double _ContentOffsetY;

        [ObservableProperty]
        private double _HoverItemXCoordinate;

        [ObservableProperty]
        private double _HoverItemYCoordinate;

        [ObservableProperty]
        private double _ContentViewportWidth;

        [ObservableProperty]
        private double _ContentViewportHeight;

        [ObservableProperty]
        private WorkspaceDimensionMode _DimensionMode;

        [ObservableProperty]
        private WorkspaceDimensionMode _WorkspaceDimensionMode;

        [ObservableProperty]
        private bool _AlwaysDisplayToolTipForLongDataKonfigSNames = false;

        [ObservableProperty]
        private bool _EnableSnapping;

        [ObservableProperty]
        private bool _UseSmartLines;

        [ObservableProperty]
        private int _CurrentlySelectedItemCount;

        [ObservableProperty]
        private PathMode _PathMode;

        [ObservableProperty]
        private PathFindingFacade _PathFindingFacade;

        [ObservableProperty]
        private bool _ShowPathFindingRaster;

        [ObservableProperty]
        private SearchGrid _CurrentSearchGrid;

        [ObservableProperty]
        private bool _IsErasingModeSelectable;

        [ObservableProperty]
        private double _CurrentEraserDiameter;

        [ObservableProperty]
        private Brush _EraserFillBrush;

        [ObservableProperty]
        private bool _IsCurrentlyBusy;

        [ObservableProperty]
        private string _CurrentlyBusyMessage;

        [ObservableProperty]
        private bool _IsToastVisible;

        [ObservableProperty]
        private string _ToastMessage;

        #region EntityManager

        /// <summary>
        /// Runs only when the item flyout closes; opening it leaves its contents in place, while
        /// closing clears them asynchronously.
        /// </summary>
        async partial void OnShowItemFlyoutChanged(bool value)
        {
            if (value)
                return;
            await ClearItemFlyout();
        }

        /// <summary>
        /// Forces the item flyout back closed whenever something opens it while a report item is
        /// being designed, so it cannot be shown in that mode.
        /// </summary>
        partial void OnShowItemFlyoutChanged(bool oldValue, bool newValue)
        {
            if (newValue && CurrentMode == CurrentEditorMode.ReportItemDesigner)
                ShowItemFlyout = false;
        }

        /// <summary>
        /// Applies the same rule as the item flyout: the workspace settings flyout cannot stay open
        /// in report item designer mode.
        /// </summary>
        partial void OnShowWorkspaceSettingsFlyoutChanged(bool oldValue, bool newValue)
        {
            if (newValue && CurrentMode == CurrentEditorMode.ReportItemDesigner)
                ShowWorkspaceSettingsFlyout = false;
        }

        #endregion

        #region Messages

        /// <summary>
        /// Every mode change asks for the flyout margin to be adjusted; nothing is sent when no
        /// messenger is set.
        /// </summary>
        partial void OnCurrentModeChanged(CurrentEditorMode value)
        {
            ControlMessenger?.Send(new ChangeFlyoutMarginMessage(this, false));
        }

        #endregion

        #region Visible Area

        #region Update Required Events (OnPropertyChanged) 

        /// <summary>
        /// Any change to zoom, scroll offset or viewport size alters the visible area, so each one
        /// requests an update.
        /// </summary>
        partial void OnContentScaleChanged(double value) => TryEnableUpdate();
        partial void OnContentOffsetXChanged(double value) => TryEnableUpdate();
        partial void OnContentOffsetYChanged(double value) => TryEnableUpdate();
        partial void OnContentViewportWidthChanged(double value) => TryEnableUpdate();
        partial void OnContentViewportHeightChanged(double value) => TryEnableUpdate();
        #endregion

        #endregion

        #region PathFinding
        /// <summary>
        /// Switching path modes first updates the raster, then reroutes all lines, so new routes
        /// use the raster matching the new mode.
        /// </summary>
        async partial void OnPathModeChanged(PathMode value)
        {
            switch (value)
            {
                case PathMode.Off:
                    // With routing off the raster is removed, and the lines are still rerouted
                    // afterwards.
                    RemovePathFindingRaster();
                    break;
                case PathMode.StationsOnly:
                case PathMode.StationsAndBendPoints:
                    // Both routing modes rebuild the search grid from the current layout before it
                    // replaces the raster.
                    var currentRaster = GetSearchGrid(false, false);
                    ReplacePathFindingRaster(currentRaster);
                    break;
            }
            await ReplaceLines();
        }
        #endregion

        /// <summary>
        /// Shows the message as a toast and returns the same text as error data, so the user and
        /// the caller both get it.
        /// </summary>
        private Error<ErrorData> pl(string message)
        {
            ShowToast(message);
            return new ErrorData(message, null).AsError();
        }
    }
}
