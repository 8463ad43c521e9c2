using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows the dialog that adds an OPC client; the handler replies with a <see cref="AddOPCClientItemMessageResult"/>.
/// </summary>
public class AddOPCClientItemMessage : RequestMessage<AddOPCClientItemMessageResult>, IMessage
{
}
