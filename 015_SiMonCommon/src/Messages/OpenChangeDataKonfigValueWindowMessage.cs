using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages;

/// <summary>
/// Opens the window that changes the value of the given data points.
/// </summary>
public class OpenChangeDataKonfigValueWindowMessage(clsCacheBase cache, List<clsDataKonfig> dataKonfigs) : IMessage
{
    public clsCacheBase Cache { get; } = cache;
    public List<clsDataKonfig> DataKonfigs { get; } = dataKonfigs;
}
