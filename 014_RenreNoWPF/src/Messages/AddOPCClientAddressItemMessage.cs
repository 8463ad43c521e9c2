using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows the dialog that adds read or write addresses to the given instance; the handler replies with a <see cref="AddOPCClientAddressItemMessageResult"/>.
/// </summary>
public class AddOPCClientAddressItemMessage(clsConfigOPCClient instance, OPCAddressType addressType) : RequestMessage<AddOPCClientAddressItemMessageResult>, IMessage
{
    public clsConfigOPCClient Instance { get; } = instance;
    public OPCAddressType AddressType { get; } = addressType;
}
