using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Asks the view with the given identifier (a host connection) to close.
/// </summary>
public class CloseControlRequestMessage(string controlIdentifier, string reason = "") : IMessage
{
    public string ControlIdentifier { get; } = controlIdentifier;
    public string Reason { get; } = reason;
}
