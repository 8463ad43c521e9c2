using System.ComponentModel;

namespace RenreNo.WPF.Enums;

/// <summary>
/// Why an export folder was written; the description is shown in the backup list.
/// </summary>
public enum ExportReason
{
    [Description("Manual export")]
    Manual,
    [Description("Automatic export")]
    Automatic,
}
