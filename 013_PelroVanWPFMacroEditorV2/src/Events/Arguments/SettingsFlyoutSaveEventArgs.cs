/*
 * Event data for a save from a settings flyout: the saved EditorItemBase and the names of the
 * properties that were saved.
 */
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using System;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class SettingsFlyoutSaveEventArgs : EventArgs
    {
        public SettingsFlyoutSaveEventArgs(EditorItemBase savedItem, List<string> savedProperties = default)
        {
            this.SavedItem = savedItem;

            // The names are copied into a list owned by this object. With a null argument that
            // list stays empty instead of null.
            if (savedProperties != null)
                this.SavedProperties.AddRange(savedProperties);
        }

        public EditorItemBase SavedItem { get; }

        public List<string> SavedProperties { get; } = new List<string>();
    }
}
