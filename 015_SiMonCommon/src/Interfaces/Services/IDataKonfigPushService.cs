using SiMon_Classes;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Pushes a data point value to the host.
/// </summary>
public interface IDataKonfigPushService
{
    void PushDataKonfigValue(clsDataKonfig dataKonfig, object value);

    void PushDataKonfigValue(string dkSName, object value);
}
