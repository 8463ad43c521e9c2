/*
 * Event data carrying the updated ExtendedEditorPathProperties instance, stored by reference so
 * handlers see that same object.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class EditorPathPropertiesUpdatedEventArgs : EventArgs
    {
        public EditorPathPropertiesUpdatedEventArgs(ExtendedEditorPathProperties properties)
        {
            this.Properties = properties;
        }

        public ExtendedEditorPathProperties Properties { get; }
    }
}
