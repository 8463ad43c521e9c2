using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Asks the editors to reset their current item; the sender is not affected.
/// </summary>
public class ResetCurrentItemMessage(object sender) : IMessage
{
    public object Sender { get; } = sender;
}
