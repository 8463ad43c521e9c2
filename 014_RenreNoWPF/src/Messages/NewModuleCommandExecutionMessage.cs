using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Messages;

/// <summary>
/// A module command is ready to run; the receiver shows it and starts it.
/// </summary>
public class NewModuleCommandExecutionMessage(HostModuleCommandExecution execution) : AsyncRequestMessage<bool>, IMessage
{
    public HostModuleCommandExecution CommandExecution { get; } = execution;
}
