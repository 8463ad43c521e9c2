/*
 * Mutable event data: a flag for setting a message, and an optional message type where null means
 * no type was given.
 */
using PelroVan.WPF.MacroEditorV2.Enums;
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class EditorMessageEventArgs : EventArgs
    {
        public bool SetMessage { get; set; }
        public EditorMessageType? MessageType { get; set; }
    }
}
