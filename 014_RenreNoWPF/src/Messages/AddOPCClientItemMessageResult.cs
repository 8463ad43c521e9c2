/*
 * Reply to the add-OPC-client request: success and cancel flags, and the added client, which may
 * be null.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Messages;

public class AddOPCClientItemMessageResult
{
    public bool Success { get; set; }
    public bool WasCancelled { get; set; }
    public clsConfigOPCClient? AddedItem { get; set; }
}
