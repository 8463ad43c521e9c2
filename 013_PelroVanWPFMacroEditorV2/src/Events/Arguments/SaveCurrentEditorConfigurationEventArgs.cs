/*
 * Holds no data; the event alone signals the save request.
 */
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class SaveCurrentEditorConfigurationEventArgs : EventArgs
    {
    }
}
