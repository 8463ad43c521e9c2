namespace RenreNo.WPF.Websocket;

/// <summary>
/// A line for the background log (e.g. data points the host pushed); DateTime.MinValue means "now".
/// </summary>
public class BackgroundInformationMessage(string message, DateTime timestamp)
{
    public string Message { get; } = message;
    public DateTime Timestamp { get; } = timestamp;
}

/// <summary>
/// The host reported one more import (increaseimportcount); the cache's counter has been raised.
/// </summary>
public class IncreaseImportCountMessage
{
}

/// <summary>
/// Payload of a module command request (modulecommandrequest): the command for the given modules
/// (none: every module) with its argument values.
/// </summary>
public class ModuleCommandRequestForHost
{
    public string Command { get; set; } = string.Empty;
    public List<Guid> Receiver { get; set; } = [];
    public List<HostModuleInteractionArgumentValue> Arguments { get; set; } = [];
}

/// <summary>
/// Payload of a module data request (moduledatarequest): the request for one module with its
/// argument values.
/// </summary>
public class ModuleDataRequestForHost
{
    public string Request { get; set; } = string.Empty;
    public Guid Receiver { get; set; }
    public List<HostModuleInteractionArgumentValue> Arguments { get; set; } = [];
}
