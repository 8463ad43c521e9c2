using Simon_MobileAppWebsocketVBHandler;

namespace RenreNo.WPF.Interfaces;

/// <summary>
/// The websocket handler of the configuration tool and its sender.
/// </summary>
public interface IDevOpsWebsocketHandler : IWebsocketHandler
{
    IDevOpsWebsocketSender Sender { get; }
}
