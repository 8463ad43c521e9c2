/*
 * Reply of the add-CMI-CGI-data dialog: success and cancel flags, plus the added item, which may
 * be null.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Messages;

public class AddCmiCgiDataItemMessageResult
{
    public bool Success { get; set; }
    public bool WasCancelled { get; set; }
    public clsConfigCMICGIDATA? AddedItem { get; set; }
}
