using SiMon_Logging;

namespace WebSockets.Common
{
    /// <summary>Logger of this library: wraps the SiMon main logger.</summary>
    public class WebSocketLogger
    {
        private readonly clsMainLogger _logger;

        public WebSocketLogger(clsMainLogger logger)
        {
            _logger = logger;
        }

        public clsMainLogger GetLogWrapper() => _logger;
    }
}
