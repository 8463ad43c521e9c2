using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages;

/// <summary>
/// A short notification shown as a toast.
/// </summary>
public class ToastNotificationMessage(string message) : IMessage
{
    public string Message { get; } = message;
}
