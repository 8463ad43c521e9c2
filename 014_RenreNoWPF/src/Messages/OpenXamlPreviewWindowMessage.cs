using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Opens (or only refreshes) the preview of a screen.
/// </summary>
public class OpenXamlPreviewWindowMessage(clsSchemaXAML schema, bool refreshOnlyIfPreviewWindowExists = false, Version? customVersion = null) : IMessage
{
    public clsSchemaXAML Schema { get; } = schema;
    public bool RefreshOnlyIfPreviewWindowExists { get; } = refreshOnlyIfPreviewWindowExists;
    public Version? CustomVersion { get; } = customVersion;
}
