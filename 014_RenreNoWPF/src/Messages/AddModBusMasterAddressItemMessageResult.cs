/*
 * Reply to a request for Modbus address items: success and cancel flags, plus the added items.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Messages;

public class AddModBusMasterAddressItemMessageResult
{
    public bool Success { get; set; }
    public bool WasCancelled { get; set; }
    public List<clsConfigNModbusItem> AddedItems { get; } = new();
}
