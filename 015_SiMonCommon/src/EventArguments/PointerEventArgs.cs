/*
 * Event data for a pointer event: its PointerType, PointerState and a count, all set after
 * construction.
 */
using SiMon_Common.Enums;

namespace SiMon_Common.EventArguments;

public class PointerEventArgs : EventArgs
{
    public PointerType PointerType { get; set; }
    public PointerState PointerState { get; set; }

    public int PointerCount { get; set; }

    public PointerEventArgs() : base()
    {
        
    }
}
