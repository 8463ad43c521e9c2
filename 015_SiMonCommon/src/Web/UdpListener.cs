/*
 * Receives UDP datagrams on a bound address and port and hands each one to a caller-supplied
 * callback until the token is cancelled. A lock-guarded flag lets only one StartListening loop run
 * per instance, and a second call made while one is active returns at once. Each loop creates its
 * own socket through GetClient and disposes it on exit.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

namespace SiMon_Common.Web;

public class UdpListener
{
    private readonly IPAddress _ListenerIP;
    private readonly int _ListenPort;
    private bool _CurrentlyActive;
    private readonly object _Lock = new();

    public UdpListener(IPAddress ip, int port = 18978)
    {
        _ListenerIP = ip;
        _ListenPort = port;
    }

    public string ListenerInfo => $"{_ListenerIP}:{_ListenPort}";

    public async Task StartListening(Action<UdpListener, UdpReceiveResult> callback, CancellationToken token)
    {
        lock (_Lock)
        {
            if (_CurrentlyActive)
                return;
            _CurrentlyActive = true;
        }

        try
        {
            using var client = GetClient();

            while (!token.IsCancellationRequested)
            {
                // Cancelling the token makes ReceiveAsync throw OperationCanceledException, which
                // leaves the loop and reaches the caller after the finally block clears the flag.
                var receivedData = await client.ReceiveAsync(token);
                callback?.Invoke(this, receivedData);
            }
        }
        finally
        {
            lock (_Lock)
                _CurrentlyActive = false;
        }
    }

    public async Task StartListening(Func<UdpListener, UdpReceiveResult, Task> asyncCallback, CancellationToken token)
    {
        lock (_Lock)
        {
            if (_CurrentlyActive)
                return;
            _CurrentlyActive = true;
        }
        try
        {
            using var client = GetClient();

            while (!token.IsCancellationRequested)
            {
                var receivedData = await client.ReceiveAsync(token);
                // The callback is awaited, so the next datagram is read only after it completes.
                await asyncCallback.Invoke(this, receivedData);
            }
        }
        finally
        {
            lock (_Lock)
                _CurrentlyActive = false;
        }
    }
        
    private UdpClient GetClient()
    {
        var client = new UdpClient();
        client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.IpTimeToLive, true);
        client.Client.ReceiveBufferSize = 500000;
        // Bind throws if the endpoint cannot be bound; the caller's finally block still resets the
        // active flag, so listening can be started again.
        client.Client.Bind(new IPEndPoint(_ListenerIP, _ListenPort));
        client.EnableBroadcast = true;

        return client;
    }


}

/// <summary>
/// Groups a listener, the sender's endpoint and a text payload in one immutable object.
/// </summary>
public class UdpListenerData
{
    public UdpListenerData(UdpListener listener, IPEndPoint sender, string data)
    {
        Listener = listener;
        Sender = sender;
        Data = data;
    }

    public UdpListener Listener { get; }
    public IPEndPoint Sender { get; }
    public string Data { get; }
}
