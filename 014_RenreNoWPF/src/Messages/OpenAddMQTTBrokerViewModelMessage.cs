using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Opens the page that adds an MQTT broker.
/// </summary>
public class OpenAddMQTTBrokerViewModelMessage : IMessage
{
}
