using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The filter text of the module commands and requests was changed.
/// </summary>
public class ModuleInteractionFilterUpdateMessage(string updatedFilter) : IMessage
{
    public string UpdatedFilter { get; } = updatedFilter;
}
