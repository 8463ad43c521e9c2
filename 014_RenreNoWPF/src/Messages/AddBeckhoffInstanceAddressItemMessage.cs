using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Enums;


namespace RenreNo.WPF.Messages
{
    /// <summary>
    /// Show a dialog to add 1 and more Beckhoff addresses to the list of the selected Beckhoff instance.
    /// The class <see cref="T:RenreNo.WPF.ViewModels.AddBeckhoffInstanceAddressDialogViewModel"/> handles this request and returns the results in the <see cref="AddBeckhoffInstanceAddressItemMessageResult"/> object.
    /// </summary>
    public class AddBeckhoffInstanceAddressItemMessage : RequestMessage<AddBeckhoffInstanceAddressItemMessageResult>, IMessage
    {
        /// <summary>
        /// The blocks the dialog adds are meant for this instance. AddressType tells which kind of
        /// address to add.
        /// </summary>
        public SiMon_Classes.clsConfigBeckhoffNet Instance { get; }
        public BeckhoffAddressType AddressType { get; }
        /// <summary>
        /// Both values are fixed at construction, so every handler sees the instance and address
        /// type the sender chose.
        /// </summary>
        public AddBeckhoffInstanceAddressItemMessage(SiMon_Classes.clsConfigBeckhoffNet instance, BeckhoffAddressType addressType)
        {
            Instance = instance;
            AddressType = addressType;
        }
    }
}
