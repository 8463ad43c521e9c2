using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows the dialog that adds read or write addresses to the given instance; the handler replies with a <see cref="AddModBusMasterAddressItemMessageResult"/>.
/// </summary>
public class AddModBusMasterAddressItemMessage(clsConfigNModBusMaster instance, ModbusAddressType addressType) : RequestMessage<AddModBusMasterAddressItemMessageResult>, IMessage
{
    public clsConfigNModBusMaster Instance { get; } = instance;
    public ModbusAddressType AddressType { get; } = addressType;
}
