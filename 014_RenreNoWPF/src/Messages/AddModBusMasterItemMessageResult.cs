/*
 * Reply to the add-Modbus-master request: success and cancel flags, and the added master, which
 * may be null.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Messages;

public class AddModBusMasterItemMessageResult
{
    public bool Success { get; set; }
    public bool WasCancelled { get; set; }
    public clsConfigNModBusMaster? AddedItem { get; set; }
}
