/*
 * Carries no data; raising the event is the whole message.
 */
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class ItemSelectionListMouseLeaveEventArgs : EventArgs
    { }
}
