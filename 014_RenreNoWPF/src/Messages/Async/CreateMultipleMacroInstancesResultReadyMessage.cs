using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages.Async;

/// <summary>
/// The dialog has its result; the window hosting it answers the request with it.
/// </summary>
public class CreateMultipleMacroInstancesResultReadyMessage(CreateMultipleMacroInstancesMessageResult result) : IMessage
{
    public CreateMultipleMacroInstancesMessageResult Result { get; } = result;
}
