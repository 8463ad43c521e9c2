/*
 * User hints for placing and connecting items; each Description attribute holds the message text
 * that is shown.
 */
using System.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum EditorMessageType : int
    {
        [Description("Please drag item into the work bench area")]
        DragIntoWorkbench = 0,
        [Description("Place item at current position")]
        PlaceAtCurrentPosition = 1,
        [Description("Select another IO pin to connect items")]
        WaitForSecondIO = 2
    }
}
