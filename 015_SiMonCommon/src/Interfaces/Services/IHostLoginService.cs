using Simon_MobileAppWebsocketVBHandler;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Hands out host logins for the configured router and host ports.
/// </summary>
public interface IHostLoginService
{
    IHostLogin GetLogin(bool sendNotifications = true, int waitingTimeInSeconds = 10);

    IHostLogin GetLogin(int routerPort, string routerUrl = "router.example", bool sendNotifications = true, int waitingTimeInSeconds = 10);

    IHostLogin GetLogin(int hostPort, bool sendNotifications = true, int waitingTimeInSeconds = 10);
}
