using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages.Async;

/// <summary>
/// Asks the view of a host connection to reload the host.
/// </summary>
public class ReloadHostMessageAsync(string controlIdentifier, string reason = "") : AsyncRequestMessage<bool>, IMessage
{
    public string ControlIdentifier { get; } = controlIdentifier;
    public string Reason { get; } = reason;
}
