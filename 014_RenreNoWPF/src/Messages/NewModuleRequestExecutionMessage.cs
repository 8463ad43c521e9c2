using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Messages;

/// <summary>
/// A module request is ready to run; the receiver shows it and starts it.
/// </summary>
public class NewModuleRequestExecutionMessage(HostModuleRequestExecution execution) : AsyncRequestMessage<bool>, IMessage
{
    public HostModuleRequestExecution RequestExecution { get; } = execution;
}
