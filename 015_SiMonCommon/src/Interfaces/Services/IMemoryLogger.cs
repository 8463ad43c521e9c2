using SiMon_Classes;
using SiMon_Common.EventArguments;
using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// A logger that keeps its entries in memory and reports additions and clearing.
/// </summary>
public interface IMemoryLogger : IExtendedLogger
{
    IEnumerable<LoggingMessage> GetLogs();

    event EventHandler<MemoryLogUpdateEventArgs> LogUpdated;

    void Clear();
}
