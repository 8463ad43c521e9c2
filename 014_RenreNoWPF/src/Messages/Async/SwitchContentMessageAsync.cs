using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages.Async;

/// <summary>
/// Asks the main view of a host connection to show a view (in place or in its own window).
/// </summary>
public class SwitchContentMessageAsync(string instanceIdentifier, Type targetView, object? additionalParameter = null, bool showAsWindow = false, string header = "") : AsyncRequestMessage<bool>, IMessage
{
    public string InstanceIdentifier { get; } = instanceIdentifier;
    public Type TargetView { get; } = targetView;
    public object? AdditionalParameter { get; } = additionalParameter;
    public bool ShowAsWindow { get; } = showAsWindow;
    public string Header { get; } = header;
}
