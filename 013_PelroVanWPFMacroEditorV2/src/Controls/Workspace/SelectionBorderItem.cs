/*
 * Draws the frame around a group selection in the editor workspace and turns its right-click menu
 * choices into events for whoever owns the selection. The constructor pairs each menu item with
 * its click handler and then builds one context menu from those pairs. OnApplyTemplate attaches
 * drag, double-click and right-click handlers to the template's thumb. The right-click opens the
 * menu, and each choice raises TransformLines, RemoveElements or InspectDatakonfigChanges with the
 * matching mode, leaving the workspace itself unchanged here.
 */
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Events;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace PelroVan.WPF.MacroEditorV2.Controls.Workspace
{
    public class SelectionBorderItem : EditorWorkspaceItem, IInspectDKChanges
    {
        /// <summary>
        /// Maps each menu item to the handler that CreateContextMenu attaches to its Click event.
        /// </summary>
        private readonly Dictionary<MenuItem, RoutedEventHandler> _MenuItemsAndHandler;

        private readonly ContextMenu _ContextMenu;

        public SelectionBorderItem()
        {
            _MenuItemsAndHandler = new()
            {
                { new() { Header = "Inspect datakonfig changes in selection" },  InspectDatakonfigChangesInSelection_Click },
                { new() { Header = "Transform lines to straight lines" },  TransformToStraightLinesMenuItem_Click },
                { new() { Header = "Transform lines to smart lines" },  TransformToSmartLinesMenuItem_Click },
                { new() { Header = "Remove lines" },  RemoveConnectionsMenuItem_Click },
                { new() { Header = "Remove all" }, RemoveAllMenuItem_Click },
            };

            // Must run after the dictionary is filled, because CreateContextMenu enumerates it;
            // the menu is built once and reused on every right-click.
            _ContextMenu = CreateContextMenu();
        }

        public event EventHandler<TransformLinesEventArgs> TransformLines;

        public event EventHandler<RemoveSelectedElementsEventArgs> RemoveElements;

        public event InspectDatakonfigChangesHandler InspectDatakonfigChanges;

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // If the template has no Thumb named PART_ThumbControl, no drag, double-click or
            // right-click handlers are attached and the context menu can never open.
            if (Template.FindName("PART_ThumbControl", this) is Thumb thumb)
            {
                thumb.DragStarted += Container_DragStarted;
                thumb.DragDelta += Container_DragDelta;
                thumb.DragCompleted += Container_DragCompleted;
                thumb.MouseDoubleClick += Container_MouseDoubleClick;
                thumb.MouseRightButtonDown += ThumbControl_MouseRightButtonDown;
            }
        }

        private void ThumbControl_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            // A right-click while the menu is already open closes it before setting IsOpen again,
            // so the popup is reopened rather than left as it was.
            if (_ContextMenu.IsOpen)
            {
                _ContextMenu.IsOpen = false;

            }
            _ContextMenu.IsOpen = true;
            // Marking the click handled stops it bubbling on to parent elements.
            e.Handled = true;
        }

        private ContextMenu CreateContextMenu()
        {
            var cm = new ContextMenu();
            foreach (var (menuItem, routedEventHandler) in _MenuItemsAndHandler)
            {
                menuItem.Click += routedEventHandler;
                cm.Items.Add(menuItem);
            }

            return cm;
        }

        private void RemoveAllMenuItem_Click(object sender, RoutedEventArgs e)
        {
            RaiseRemoveElements(RemoveSelectedElementsType.All);
        }

        private void RemoveConnectionsMenuItem_Click(object sender, RoutedEventArgs e)
        {
            RaiseRemoveElements(RemoveSelectedElementsType.Connections);
        }

        private void InspectDatakonfigChangesInSelection_Click(object sender, RoutedEventArgs e)
        {
            RaiseInspectDatakonfigChanges();
        }

        private void TransformToStraightLinesMenuItem_Click(object sender, RoutedEventArgs e)
        {
            RaiseTransformLines(TransformLineMode.Straight);
        }

        private void TransformToSmartLinesMenuItem_Click(object sender, RoutedEventArgs e)
        {
            RaiseTransformLines(TransformLineMode.Smart);

        }

        private void RaiseInspectDatakonfigChanges()
        {
            // With no subscribers the null-conditional call does nothing, so the menu choice has
            // no effect; the other two Raise methods behave the same way.
            InspectDatakonfigChanges?.Invoke(this, new InspectDatakonfigChangesEventArgs());
        }

        private void RaiseTransformLines(TransformLineMode lineMode)
        {
            TransformLines?.Invoke(this, new TransformLinesEventArgs(lineMode));
        }

        private void RaiseRemoveElements(RemoveSelectedElementsType type)
        {
            RemoveElements?.Invoke(this, new RemoveSelectedElementsEventArgs(type));
        }


    }
}
