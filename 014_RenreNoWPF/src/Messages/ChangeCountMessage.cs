using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// How many items differ from the host's configuration.
/// </summary>
public class ChangeCountMessage(int addedItems, int removedItems, int updatedItems) : IMessage
{
    public int AddedItems { get; } = addedItems;
    public int RemovedItems { get; } = removedItems;
    public int UpdatedItems { get; } = updatedItems;
}
