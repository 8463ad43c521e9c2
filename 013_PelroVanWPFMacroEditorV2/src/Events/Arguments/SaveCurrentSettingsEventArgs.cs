/*
 * Event data carrying the WorkspaceSettings instance to save, stored as a reference to the
 * caller's object.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class SaveCurrentSettingsEventArgs : EventArgs
    {
        public WorkspaceSettings Settings { get; }

        public SaveCurrentSettingsEventArgs(WorkspaceSettings settings)
        {
            this.Settings = settings;
        }
    }
}
