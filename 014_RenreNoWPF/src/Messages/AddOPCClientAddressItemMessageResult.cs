/*
 * Reply to a request for OPC client address items: success and cancel flags, plus the added items.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Messages;

public class AddOPCClientAddressItemMessageResult
{
    public bool Success { get; set; }
    public bool WasCancelled { get; set; }
    public List<clsConfigOPCClientItem> AddedItems { get; } = new();
}
