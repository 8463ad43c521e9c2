using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Values to push to data points of the host, now or with the next transfer.
/// </summary>
public class PushDataKonfigValueMessage(List<clsDataKonfig> dataKonfigs, object value, bool pushImmediately = false) : IMessage
{
    public List<clsDataKonfig> DataKonfigs { get; } = dataKonfigs;
    public object Value { get; } = value;
    public bool PushImmediately { get; } = pushImmediately;
}
