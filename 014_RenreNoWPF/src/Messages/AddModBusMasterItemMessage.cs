using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows the dialog that adds a Modbus master; the handler replies with a <see cref="AddModBusMasterItemMessageResult"/>.
/// </summary>
public class AddModBusMasterItemMessage : RequestMessage<AddModBusMasterItemMessageResult>, IMessage
{
}
