/*
 * Builds clsHostLogin instances from a stored router URL, router port and host port. The two
 * overloads that take a port create a temporary service with that value replaced and delegate to
 * the first GetLogin, so all three share one construction path.
 */
using Simon_MobileAppWebsocketVBHandler;

using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services
{
    public class DefaultHostLoginService : IHostLoginService
    {
        private readonly string _RouterURL;

        private readonly int _RouterPort;

        private readonly int _HostPort;

        public DefaultHostLoginService(string routerURL, int routerPort, int hostPort)
        {
            _RouterURL = routerURL;
            _RouterPort = routerPort;
            _HostPort = hostPort;
        }
     
        public IHostLogin GetLogin(bool sendNotifications = true, int waitingTimeInSeconds = 10)
        {
            // Seconds become milliseconds; e.g. the default 10 gives 10000.
            var waitingTimeInMs = waitingTimeInSeconds * 1000;

            return new clsHostLogin(_RouterURL, _RouterPort, _HostPort, sendNotifications, waitingTimeInMs, "GarroDorLogin");
        }

        /// <summary>
        /// The router URL is replaced as well: when none is given, the parameter default is used,
        /// not the stored URL.
        /// </summary>
        public IHostLogin GetLogin(int routerPort, string routerUrl = "router.example", bool sendNotifications = true, int waitingTimeInSeconds = 10)
        {
            var service = new DefaultHostLoginService(routerUrl, routerPort, _HostPort);
            return service.GetLogin(sendNotifications, waitingTimeInSeconds);
        }

        public IHostLogin GetLogin(int hostPort, bool sendNotifications = true, int waitingTimeInSeconds = 10)
        {
            var service = new DefaultHostLoginService(_RouterURL, _RouterPort, hostPort);
            return service.GetLogin(sendNotifications, waitingTimeInSeconds);
        }
    }
}
