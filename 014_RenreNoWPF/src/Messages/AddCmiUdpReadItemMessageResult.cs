/*
 * Reply of the add-CMI-UDP-read dialog: success and cancel flags, plus the added item, which may
 * be null.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Messages;

public class AddCmiUdpReadItemMessageResult
{
    public bool Success { get; set; }
    public bool WasCancelled { get; set; }
    public clsConfigUDPCMI? AddedItem { get; set; }
}
