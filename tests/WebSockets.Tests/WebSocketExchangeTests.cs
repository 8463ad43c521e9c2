/*
 * Runs a WebServer and a WebSocketClient over loopback in one process. The server answers every
 * text frame with an answer message that echoes the d field. The test checks that the connection
 * opens, that service IDs match and the client type is Host, that one round trip works, and that
 * both sides see the close.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Newtonsoft.Json.Linq;
using SiMon_Logging;
using WebSockets.Client;
using WebSockets.Common;
using WebSockets.Router;
using WebSockets.Server;
using Xunit;

public class WebSocketExchangeTests
{
    [Fact]
    public void ClientAndServerExchangeJObjectsBothWays()
    {
        var logger = new WebSocketLogger(new clsMainLogger(false, false, "WebSocketsTest"));
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        // Port 0 lets the OS choose a free port, which is released again before the server listens
        // on it.
        probe.Stop();

        using var server = new WebServer(new ServiceFactory(AppContext.BaseDirectory, logger), logger);
        // This handler uses e.Data[2] as the connection's service and e.Data[1] as the received
        // JObject.
        server.NewTextFrame += (s, e) => ((SimonWebSocketService)e.Data[2])
            .SendJObjectAfterEncryption(new JObject { ["m"] = "answer", ["d"] = ((JObject)e.Data[1])["d"] });
        server.Listen(port, IPAddress.Loopback, "", "");

        var client = new WebSocketClient(true, logger);
        var received = new BlockingCollection<string>();
        var opened = new ManualResetEventSlim();
        var closed = new ManualResetEventSlim();
        client.TextFrame += (s, e) => received.Add(e.Text);
        client.ConnectionOpened += (s, e) => opened.Set();
        client.ConnectionClosed += (s, e) => closed.Set();
        // OpenBlocking runs on its own background thread while the test waits on the opened event.
        new Thread(() => client.OpenBlocking(new Uri($"ws://127.0.0.1:{port}/simon"), "net", true, false, "", "", "*")) { IsBackground = true }.Start();

        Assert.True(opened.Wait(5000));
        // There is no server-side event to wait on, so the open connection list is polled for up
        // to five seconds.
        Assert.True(SpinWait.SpinUntil(() => server.OpenConnections.Count() == 1, 5000));
        var service = server.OpenConnections.Single();
        Assert.Equal(service.WebSocketServiceID, client.WebSocketServiceID);
        Assert.Equal(enumSimonTyp.Host, service.SimonClientType);

        client.SendJObjectAfterEncryption(new JObject { ["m"] = "ping", ["d"] = 42 });
        Assert.True(received.TryTake(out var text, 5000));
        Assert.Equal("answer", (string)JObject.Parse(text)["m"]);
        Assert.Equal(42, (int)JObject.Parse(text)["d"]);

        // Disposing the client must fire ConnectionClosed and leave the server with no open
        // connections.
        client.Dispose();
        Assert.True(closed.Wait(5000));
        Assert.True(SpinWait.SpinUntil(() => !server.OpenConnections.Any(), 5000));
    }
}
