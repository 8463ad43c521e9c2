using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Threading.Tasks;
using WebSockets.Common;
using WebSockets.Events;
using NetWebSocket = System.Net.WebSockets.WebSocket;

namespace WebSockets.Client
{
    /// <summary>
    /// A websocket client. OpenBlocking connects, raises ConnectionOpened, raises TextFrame for every frame and
    /// returns when the connection ends (also after Dispose); ConnectionClosed is raised then, and also when the
    /// connection could not be opened.
    /// </summary>
    public class WebSocketClient : WebSocketBase
    {
        private readonly bool _noDelay;

        public WebSocketClient(bool noDelay, WebSocketLogger logger) : base(logger)
        {
            _noDelay = noDelay;
        }

        public event EventHandler<TextFrameEventArgs> TextFrame;
        public event EventHandler<ConnectionOpenedEventArgs> ConnectionOpened;
        public event EventHandler ConnectionClosed;

        /// <summary>The TCP connection (its socket's endpoints are what punch-through exchanges).</summary>
        public TcpClient TcpClient { get; private set; }

        /// <summary>
        /// Connects to uri (ws or wss), binding the local end to localIP:localPort when given (punch-through).
        /// networkName, isHost and allowedCrossNetworks go to the peer as upgrade headers; the peer (server) takes
        /// isHost as the SimonClientType of the connection. reserved: False at every call, not used.
        /// </summary>
        public void OpenBlocking(Uri uri, string networkName, bool isHost, bool reserved, string localIP, string localPort, string allowedCrossNetworks)
        {
            SimonClientType = isHost ? enumSimonTyp.Host : enumSimonTyp.SimonClient;
            var headers = new Dictionary<string, string>
            {
                [Handshake.ClientTypeHeader] = SimonClientType.ToString(),
                [Handshake.NetworkHeader] = networkName ?? "",
                [Handshake.CrossNetworksHeader] = allowedCrossNetworks ?? ""
            };
            Run(uri, localIP, localPort, async stream =>
            {
                var answer = await Handshake.ConnectAsync(stream, uri, headers, Cancellation.Token).ConfigureAwait(false);
                if (answer.TryGetValue(Handshake.ServiceIdHeader, out var id)) WebSocketServiceID = id;
                return false;
            });
        }

        /// <summary>Connects the TCP link, runs the handshake (which returns whether this end is the websocket server) and the receive loop.</summary>
        protected void Run(Uri uri, string localIP, string localPort, Func<Stream, Task<bool>> handshake)
        {
            try
            {
                if (string.IsNullOrEmpty(localIP))
                    TcpClient = new TcpClient { NoDelay = _noDelay };
                else
                {
                    var local = new IPEndPoint(IPAddress.Parse(localIP), int.Parse(localPort));
                    TcpClient = new TcpClient(local.AddressFamily) { NoDelay = _noDelay };
                    TcpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                    TcpClient.Client.Bind(local);
                }
                TcpClient.ConnectAsync(uri.Host, uri.Port, Cancellation.Token).AsTask().GetAwaiter().GetResult();
                Stream stream = TcpClient.GetStream();
                if (uri.Scheme == "wss")
                {
                    var ssl = new SslStream(stream);
                    ssl.AuthenticateAsClient(uri.Host);
                    stream = ssl;
                }
                bool isServer = handshake(stream).GetAwaiter().GetResult();
                Socket = NetWebSocket.CreateFromStream(stream, isServer, null, TimeSpan.FromSeconds(30));
                ConnectTimeStamp = DateTime.Now;
                Logger?.GetLogWrapper()?.LogInfo($"Websocket {WebSocketServiceID} connected to {uri}");
                ConnectionOpened?.Invoke(this, new ConnectionOpenedEventArgs());
                ReceiveLoopAsync().GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                Logger?.GetLogWrapper()?.LogWarning($"Websocket connection to {uri} failed: {ex.Message}");
            }
            finally
            {
                Socket?.Abort();
                TcpClient?.Close();
                ConnectionClosed?.Invoke(this, EventArgs.Empty);
            }
        }

        protected override void OnText(string text)
        {
            TextFrame?.Invoke(this, new TextFrameEventArgs(text));
        }

        public override void Dispose()
        {
            base.Dispose();
            TcpClient?.Close();
        }
    }

    /// <summary>
    /// The host's end of a punch-through link: it opens the TCP connection towards the client (whose
    /// WebSocketClient connects at the same time), then plays the websocket server on it: it waits for the
    /// client's upgrade request and answers it.
    /// </summary>
    public class WebSocketClientForServer : WebSocketClient
    {
        public WebSocketClientForServer(bool noDelay, WebSocketLogger logger) : base(noDelay, logger)
        {
        }

        /// <summary>Binds the local end to hostInternalIP:hostInternalPort when given. networkName, isHost, reserved: not used.</summary>
        public void OpenBlocking(Uri uri, string networkName, bool isHost, bool reserved, string hostInternalIP, string hostInternalPort)
        {
            Run(uri, hostInternalIP, hostInternalPort, async stream =>
            {
                var request = await Handshake.ReadHeadAsync(stream, Cancellation.Token).ConfigureAwait(false);
                await Handshake.AcceptAsync(stream, request, WebSocketServiceID, Cancellation.Token).ConfigureAwait(false);
                SimonClientType = Handshake.ClientType(request);
                return true;
            });
        }
    }
}
