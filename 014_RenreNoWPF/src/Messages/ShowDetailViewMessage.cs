using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows the details of an item.
/// </summary>
public class ShowDetailViewMessage(IDevOpsChangeable item) : IMessage
{
    public IDevOpsChangeable Item { get; } = item;
}
