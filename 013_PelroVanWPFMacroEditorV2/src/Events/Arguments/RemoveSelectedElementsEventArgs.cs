/*
 * Event data stating which kind of removal of the selected elements was requested, as a
 * RemoveSelectedElementsType value.
 */
using PelroVan.WPF.MacroEditorV2.Enums;
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class RemoveSelectedElementsEventArgs : EventArgs
    {
        public RemoveSelectedElementsEventArgs(RemoveSelectedElementsType type) 
        {
            this.Type = type;
        }

        public RemoveSelectedElementsType Type { get; }
    }
}
