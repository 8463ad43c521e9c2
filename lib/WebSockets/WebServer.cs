/*
 * Runs a websocket server over a TcpListener. Listen starts an accept loop, and each TCP client is
 * served on its own task: optional TLS, the upgrade handshake, registration in _connections under
 * the service id, then the service's receive loop. Decrypted text frames come back through
 * OnServiceText as NewTextFrame. When the loop ends the connection is unregistered,
 * ConnectionClosed is raised and the socket closed. Dispose stops accepting and pending handshakes
 * and aborts the open sockets.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using WebSockets.Common;
using WebSockets.Common.Events;
using WebSockets.Server.Shared;
using NetWebSocket = System.Net.WebSockets.WebSocket;

namespace WebSockets.Server.Shared
{
    public interface IWebServer : IDisposable
    {
        /// <summary>Starts listening on _IpAddr:port (Nothing = every address); with certPath, connections use TLS (wss).</summary>
        void Listen(int port, IPAddress _IpAddr, string certPath, string certPassword);

        /// <summary>Raised for every text frame of any connection, see <see cref="TextEventArgs"/>.</summary>
        event EventHandler<TextEventArgs> NewTextFrame;

        /// <summary>Raised when an open connection has closed; the sender is its <see cref="SimonWebSocketService"/>.</summary>
        event EventHandler ConnectionClosed;

        /// <summary>The connections open now (a snapshot).</summary>
        IEnumerable<SimonWebSocketService> OpenConnections { get; }
    }
}

namespace WebSockets.Server
{
    /// <summary>Creates the service object of each new connection.</summary>
    public class ServiceFactory
    {
        /// <summary>webRoot: folder of the server's files; this server answers websocket upgrades only and serves no files.</summary>
        public ServiceFactory(string webRoot, WebSocketLogger logger)
        {
            WebRoot = webRoot;
            Logger = logger;
        }

        public string WebRoot { get; }
        public WebSocketLogger Logger { get; }

        internal SimonWebSocketService CreateService(WebServer server) => new SimonWebSocketService(server, Logger);
    }

    /// <summary>The server's end of one websocket connection (ws://ip:port/channel).</summary>
    public class SimonWebSocketService : WebSocketBase
    {
        private readonly WebServer _server;

        internal SimonWebSocketService(WebServer server, WebSocketLogger logger) : base(logger)
        {
            _server = server;
        }

        /// <summary>
        /// Socket stays null until the handshake is done, so sending on a service before Attach
        /// throws InvalidOperationException.
        /// </summary>
        internal void Attach(NetWebSocket socket) => Socket = socket;

        protected override void OnText(string text) => _server.OnServiceText(this, text);
    }

    /// <summary>A websocket server on a TcpListener; every accepted connection becomes a <see cref="SimonWebSocketService"/>.</summary>
    public class WebServer : IWebServer
    {
        private readonly ServiceFactory _factory;
        private readonly WebSocketLogger _logger;
        /// <summary>
        /// Holds only connections that finished the handshake, keyed by WebSocketServiceID; several
        /// serve tasks add and remove entries at once, hence the concurrent dictionary.
        /// </summary>
        private readonly ConcurrentDictionary<string, SimonWebSocketService> _connections = new ConcurrentDictionary<string, SimonWebSocketService>();
        private readonly CancellationTokenSource _cancellation = new CancellationTokenSource();
        private TcpListener _listener;
        private X509Certificate2 _certificate;

        public WebServer(ServiceFactory serviceFactory, WebSocketLogger logger)
        {
            _factory = serviceFactory;
            _logger = logger;
        }

        public event EventHandler<TextEventArgs> NewTextFrame;
        public event EventHandler ConnectionClosed;

        public IEnumerable<SimonWebSocketService> OpenConnections => _connections.Values;

        public void Listen(int port, IPAddress _IpAddr, string certPath, string certPassword)
        {
            // The certificate loads before the listener starts, so a wrong path or password throws
            // here and nothing listens.
            if (!string.IsNullOrEmpty(certPath)) _certificate = X509CertificateLoader.LoadPkcs12FromFile(certPath, certPassword);
            _listener = new TcpListener(_IpAddr ?? IPAddress.Any, port);
            _listener.Start();
            _logger?.GetLogWrapper()?.LogInfo($"Websocket server listening on {_listener.LocalEndpoint}");
            // The accept loop is not awaited; Listen returns as soon as the port is open.
            _ = AcceptLoopAsync(_listener);
        }

        private async Task AcceptLoopAsync(TcpListener listener)
        {
            try
            {
                while (true)
                {
                    var tcp = await listener.AcceptTcpClientAsync(_cancellation.Token).ConfigureAwait(false);
                    // Each client is served on its own task, so a slow TLS or handshake exchange
                    // does not hold up the next accept.
                    _ = Task.Run(() => ServeAsync(tcp));
                }
            }
            catch (Exception ex) when (ex is OperationCanceledException || ex is ObjectDisposedException || ex is SocketException)
            {
                // the listener was stopped
            }
        }

        private async Task ServeAsync(TcpClient tcp)
        {
            // Created before the try so that finally can use its id and dispose it even when TLS
            // or the handshake fails.
            var service = _factory.CreateService(this);
            try
            {
                Stream stream = tcp.GetStream();
                if (_certificate != null)
                {
                    var ssl = new SslStream(stream);
                    await ssl.AuthenticateAsServerAsync(_certificate).ConfigureAwait(false);
                    stream = ssl;
                }
                var request = await Handshake.ReadHeadAsync(stream, _cancellation.Token).ConfigureAwait(false);
                await Handshake.AcceptAsync(stream, request, service.WebSocketServiceID, _cancellation.Token).ConfigureAwait(false);
                service.SimonClientType = Handshake.ClientType(request);
                service.ConnectTimeStamp = DateTime.Now;
                // Server side, no subprotocol, a keep-alive ping every 30 seconds.
                service.Attach(NetWebSocket.CreateFromStream(stream, true, null, TimeSpan.FromSeconds(30)));
                // Registered only after Attach, so OpenConnections never lists a service that
                // cannot send yet.
                _connections[service.WebSocketServiceID] = service;
                _logger?.GetLogWrapper()?.LogInfo($"Websocket {service.WebSocketServiceID} opened from {tcp.Client.RemoteEndPoint} ({request[""]})");
                await service.ReceiveLoopAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _logger?.GetLogWrapper()?.LogWarning($"Websocket connection failed: {ex.Message}");
            }
            finally
            {
                // TryRemove succeeds only for registered services, so ConnectionClosed is raised
                // once, and only for connections whose handshake completed.
                if (_connections.TryRemove(service.WebSocketServiceID, out _))
                {
                    _logger?.GetLogWrapper()?.LogInfo($"Websocket {service.WebSocketServiceID} closed");
                    ConnectionClosed?.Invoke(service, EventArgs.Empty);
                }
                service.Dispose();
                tcp.Close();
            }
        }

        /// <summary>Raises NewTextFrame with Data = { this server, the JObject payload, the service to answer on }.</summary>
        internal void OnServiceText(SimonWebSocketService service, string text)
        {
            // Runs on the connection's receive loop, which reads the next frame only after the
            // handlers return; JObject.Parse throws on text that is not a JSON object, and the
            // receive loop logs that and goes on.
            NewTextFrame?.Invoke(this, new TextEventArgs(new List<object> { this, JObject.Parse(text), service }));
        }

        public void Dispose()
        {
            _cancellation.Cancel();
            _listener?.Stop();
            // Disposing a service ends its receive loop; its serve task then removes it and still
            // raises ConnectionClosed.
            foreach (var service in _connections.Values) service.Dispose();
        }
    }
}
