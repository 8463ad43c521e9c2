using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Properties of a data point were pushed to the host.
/// </summary>
public class PushDatakonfigPropertyChangedValue : IMessage
{
}
