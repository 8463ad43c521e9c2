using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The user switched to another tab.
/// </summary>
public class TabHasBeenSwitchedMessage : IMessage
{
}
