using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The main menu was opened or closed.
/// </summary>
public class MainMenuOpenChangedMessage(bool isOpen) : IMessage
{
    public bool IsOpen { get; } = isOpen;
}
