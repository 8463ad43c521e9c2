using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Opens a diagram of the given data points.
/// </summary>
public class OpenDataKonfigDiagramMessage(DevOpsCache cache, List<clsDataKonfig> dataKonfigs) : IMessage
{
    public DevOpsCache Cache { get; } = cache;
    public List<clsDataKonfig> DataKonfigs { get; } = dataKonfigs;
}
