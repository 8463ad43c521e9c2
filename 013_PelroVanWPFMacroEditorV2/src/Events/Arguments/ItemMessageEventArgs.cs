/*
 * Event data holding one message string. The constructor overwrites the empty default, so a null
 * argument stays null.
 */
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class ItemMessageEventArgs : EventArgs
    {
        public ItemMessageEventArgs(string message)
        {
            this.Message = message;
        }

        public string Message { get; } = "";
    }
}
