namespace SiMon_Common.ReturnValues;

/// <summary>
/// The container daemon could not be reached.
/// </summary>
public record DaemonOffline;
