using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows the dialog that adds a CMI UDP write configuration; the handler replies with a <see cref="AddCmiUdpWriteItemMessageResult"/>.
/// </summary>
public class AddCmiUdpWriteItemMessage : RequestMessage<AddCmiUdpWriteItemMessageResult>, IMessage
{
}
