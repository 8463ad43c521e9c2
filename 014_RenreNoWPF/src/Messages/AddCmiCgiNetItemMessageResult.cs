/*
 * Reply of the add-CMI-CGI-net dialog: success and cancel flags, plus the added item, which may be
 * null.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Messages;

public class AddCmiCgiNetItemMessageResult
{
    public bool Success { get; set; }
    public bool WasCancelled { get; set; }
    public clsConfigCMICGINET? AddedItem { get; set; }
}
