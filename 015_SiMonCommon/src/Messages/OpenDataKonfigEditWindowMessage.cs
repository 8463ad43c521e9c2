using SiMon_Classes;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages;

/// <summary>
/// Opens the window that edits a data point or adds one from a template (the default: no data point given).
/// </summary>
public class OpenDataKonfigEditWindowMessage(clsCacheBase cache, DataKonfigEditMode mode = DataKonfigEditMode.AddNewByTemplate, clsDataKonfig? dataKonfig = null) : IMessage
{
    public clsCacheBase Cache { get; } = cache;
    public DataKonfigEditMode Mode { get; } = mode;
    public clsDataKonfig? DataKonfig { get; } = dataKonfig;
}
