using SiMon_Classes;

namespace RenreNo.WPF.Models;

/// <summary>
/// The value the user pushed to the data points of the value change window.
/// </summary>
public class OpenChangeDataKonfigValueWindowMessageResult(List<clsDataKonfig> dataKonfigs, object value, bool pushImmediately)
{
    public List<clsDataKonfig> DataKonfigs { get; } = dataKonfigs;
    public object Value { get; } = value;
    public bool PushImmediately { get; } = pushImmediately;
}

/// <summary>
/// The value change window has its result and can close.
/// </summary>
public class OpenChangeDataKonfigValueWindowResultReadyMessage(OpenChangeDataKonfigValueWindowMessageResult result)
{
    public OpenChangeDataKonfigValueWindowMessageResult Result { get; } = result;
}
