using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Asks the main view to show the macro editor.
/// </summary>
public class NavigateToMacroEditorMessage : AsyncRequestMessage<bool>, IMessage
{
}
