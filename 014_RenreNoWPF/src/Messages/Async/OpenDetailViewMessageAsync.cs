using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages.Async;

/// <summary>
/// Opens the detail view of an item.
/// </summary>
public class OpenDetailViewMessageAsync(IDevOpsChangeable item) : AsyncRequestMessage<bool>, IMessage
{
    public IDevOpsChangeable Item { get; } = item;
}
