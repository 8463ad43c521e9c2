/*
 * Reacts to the workspace's generated property-change hooks. Flyouts are kept shut in the report
 * item designer mode, and closing the item flyout clears it. A mode change tells the messenger to
 * reset the flyout margin, and changes to scale, offset or viewport size request a visible-area
 * update. A new path mode swaps or removes the pathfinding raster before lines are redrawn.
 */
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
using PelroVan.WPF.MacroEditorV2.Pathfinding;
using System;
using System.Windows.Media;

namespace PelroVan.WPF.MacroEditorV2.Controls
{
    public partial class EditorWorkspace : EditorItemBase, IEditorWorkspace
    {
        #region EntityManager

        /// <summary>
        /// The setter does not wait for this async void hook, so ClearItemFlyout may finish after
        /// the property has changed.
        /// </summary>
        async partial void OnShowItemFlyoutChanged(bool value)
        {
            if (value)
                return;
            await ClearItemFlyout();
        }

        partial void OnShowItemFlyoutChanged(bool oldValue, bool newValue)
        {
            // Forcing the value back to false re-enters the change hooks with false, which then
            // clears the item flyout.
            if (newValue && CurrentMode == CurrentEditorMode.ReportItemDesigner)
                ShowItemFlyout = false;
        }

        partial void OnShowWorkspaceSettingsFlyoutChanged(bool oldValue, bool newValue)
        {
            if (newValue && CurrentMode == CurrentEditorMode.ReportItemDesigner)
                ShowWorkspaceSettingsFlyout = false;
        }

        #endregion

        #region Messages

        partial void OnCurrentModeChanged(CurrentEditorMode value)
        {
            // Skipped silently when ControlMessenger is null.
            ControlMessenger?.Send(new ChangeFlyoutMarginMessage(this, false));
        }

        #endregion

        #region Visible Area

        #region Update Required Events (OnPropertyChanged) 

        /// <summary>
        /// Any of these five viewport values changing goes through TryEnableUpdate.
        /// </summary>
        partial void OnContentScaleChanged(double value) => TryEnableUpdate();
        partial void OnContentOffsetXChanged(double value) => TryEnableUpdate();
        partial void OnContentOffsetYChanged(double value) => TryEnableUpdate();
        partial void OnContentViewportWidthChanged(double value) => TryEnableUpdate();
        partial void OnContentViewportHeightChanged(double value) => TryEnableUpdate();
        #endregion

        #endregion

        #region PathFinding
        async partial void OnPathModeChanged(PathMode value)
        {
            switch (value)
            {
                case PathMode.StraightLines:
                    RemovePathFindingRaster();
                    break;
                case PathMode.PathFinding_AStar4D:
                case PathMode.PathFinding_AStar8D:
                    // The new grid replaces any raster already installed for the previous mode.
                    var currentRaster = GetSearchGrid(false, false);
                    ReplacePathFindingRaster(currentRaster);
                    break;
            }
            // Runs for every mode, including values the switch does not match, so lines follow the
            // new routing.
            await ReplaceLines();
        }
        #endregion

        /// <summary>
        /// Shows the message as a toast and also returns it as an error result for the caller to
        /// pass on.
        /// </summary>
        private Error<ErrorData> pl(string message)
        {
            ShowToast(message);
            return new ErrorData(message, null).AsError();
        }
    }
}
