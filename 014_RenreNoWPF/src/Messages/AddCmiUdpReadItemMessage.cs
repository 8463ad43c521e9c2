using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows the dialog that adds a CMI UDP read configuration; the handler replies with a <see cref="AddCmiUdpReadItemMessageResult"/>.
/// </summary>
public class AddCmiUdpReadItemMessage : RequestMessage<AddCmiUdpReadItemMessageResult>, IMessage
{
}
