using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages.Async;

/// <summary>
/// Asks the main view to show the view shown before.
/// </summary>
public class TrySwitchBackContentMessageAsync : AsyncRequestMessage<bool>, IMessage
{
}
