/*
 * Event data for a memory log update: how to apply it and the LoggingMessage entries added;
 * AddedLogs stays null unless set.
 */
using SiMon_Common.Models;

namespace SiMon_Common.EventArguments;

public class MemoryLogUpdateEventArgs : EventArgs
{
    public MemoryLogUpdateEventArgs()
    {
        
    }
    
    public UpdateBehaviour UpdateBehaviour { get; set; }
    
    public IEnumerable<LoggingMessage> AddedLogs { get; set; }
}
