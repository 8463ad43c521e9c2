using Simon_MobileAppWebsocketVBHandler;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Hands out the websocket sender currently in use.
/// </summary>
public interface IWebsocketProvider
{
    IWebsocketSender? GetSender();
}
