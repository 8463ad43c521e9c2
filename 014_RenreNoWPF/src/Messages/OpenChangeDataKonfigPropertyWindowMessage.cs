using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Opens the window that changes properties of the given data points.
/// </summary>
public class OpenChangeDataKonfigPropertyWindowMessage(DevOpsCache cache, List<clsDataKonfig> dataKonfigs) : IMessage
{
    public DevOpsCache Cache { get; } = cache;
    public List<clsDataKonfig> DataKonfigs { get; } = dataKonfigs;
}
