/*
 * Event data for a selected item of any type, with a flag saying whether the item is to be treated
 * as read-only.
 */
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Enums;
using System;
using System.Windows;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class ItemSelectedEventArgs : EventArgs
    {
        /// <summary>
        /// Without a flag argument, IsReadOnly stays at its default of false.
        /// </summary>
        public ItemSelectedEventArgs(object selectedItem) 
        {
            this.SelectedItem = selectedItem;

        }

        public ItemSelectedEventArgs(object selectedItem, bool isReadOnly)
        {
            this.SelectedItem = selectedItem;
            this.IsReadOnly = isReadOnly;
        }

        public object SelectedItem { get; }

        public bool IsReadOnly { get; }
    }
}
