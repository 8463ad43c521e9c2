using SiMon_Common.Interfaces;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The list of host modules was refreshed.
/// </summary>
public class HostModuleUpdatedMessage(List<HostModuleData> hostModules) : IMessage
{
    public List<HostModuleData> HostModules { get; } = hostModules;
}
