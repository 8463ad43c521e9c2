namespace RenreNo.WPF.Websocket;

/// <summary>
/// A line for the background log (e.g. data points the host pushed); DateTime.MinValue means "now".
/// </summary>
public class BackgroundInformationMessage(string message, DateTime timestamp)
{
    public string Message { get; } = message;
    public DateTime Timestamp { get; } = timestamp;
}
