using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Messages.Async;

/// <summary>
/// Opens the dialog that creates several macros from one template; the reply holds them.
/// </summary>
public class CreateMultipleMacroInstancesMessageAsync(DevOpsCache cache, clsMacroVorlage template) : AsyncRequestMessage<CreateMultipleMacroInstancesMessageResult>, IMessage
{
    public DevOpsCache Cache { get; } = cache;
    public clsMacroVorlage Template { get; } = template;
}
