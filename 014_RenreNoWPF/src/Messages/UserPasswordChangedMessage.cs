using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The password of the signed-in user has changed.
/// </summary>
public class UserPasswordChangedMessage : IMessage
{
}
