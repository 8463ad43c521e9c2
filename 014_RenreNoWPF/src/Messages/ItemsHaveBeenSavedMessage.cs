using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Items of one kind have been saved to the cache; information-only messages refresh views without a quick save.
/// </summary>
public class ItemsHaveBeenSavedMessage(SavableContent itemType = SavableContent.Unspecified, object? additionalInfo = null, bool isInformationOnly = false) : IMessage
{
    public SavableContent ItemType { get; } = itemType;
    public object? AdditionalInfo { get; } = additionalInfo;
    public bool IsInformationOnly { get; } = isInformationOnly;
}
