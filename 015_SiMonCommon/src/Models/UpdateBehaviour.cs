namespace SiMon_Common.Models;

/// <summary>
/// What changed in a memory log.
/// </summary>
public enum UpdateBehaviour
{
    LogsAdded,
    LogsCleared
}
