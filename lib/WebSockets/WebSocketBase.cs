using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using CryptoLib;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using NetWebSocket = System.Net.WebSockets.WebSocket;
using System.Net.WebSockets;

namespace WebSockets.Common
{
    /// <summary>Kind of Simon program that opened a connection (sent by the client in its upgrade request).</summary>
    public enum enumSimonTyp
    {
        SimonClient,
        Host
    }

    /// <summary>
    /// Base of every socket of this library (server-side service and clients): one RFC 6455 connection.
    /// Every text frame this library sends is the JSON text encrypted with <see cref="CryptWithSalt"/> (AES-256,
    /// Base64) under a key that both ends of this library share (<see cref="ChannelPassword"/>/<see cref="ChannelSalt"/>);
    /// the receiving end decrypts each frame before it raises its text event.
    /// </summary>
    public abstract class WebSocketBase : IDisposable
    {
        private const string ChannelPassword = "SiMon.WebSockets.Channel";
        private const string ChannelSalt = "SiMon.WebSockets.Salt";
        private static readonly Lazy<ICrypt> Crypt = new Lazy<ICrypt>(() => new CryptWithSalt(
            SecureStrings.ConvertToSecureString(ChannelPassword), SecureStrings.ConvertToSecureString(ChannelSalt)));

        private readonly SemaphoreSlim _sendLock = new SemaphoreSlim(1, 1);
        protected readonly CancellationTokenSource Cancellation = new CancellationTokenSource();
        protected NetWebSocket Socket;
        protected readonly WebSocketLogger Logger;

        protected WebSocketBase(WebSocketLogger logger)
        {
            Logger = logger;
        }

        /// <summary>Id of this connection; the server gives it out in its upgrade answer, the client takes it over.</summary>
        public string WebSocketServiceID { get; set; } = Guid.NewGuid().ToString();
        public double PartnerWebsocketVersion { get; set; }
        public DateTime ConnectTimeStamp { get; set; } = DateTime.Now;
        public enumSimonTyp SimonClientType { get; set; }
        public bool ReceiveDKs { get; set; } = true;

        public void SendJObjectAfterEncryption(JObject obj)
        {
            SendJObjectAfterEncryptionAsync(obj, CancellationToken.None).GetAwaiter().GetResult();
        }

        public async Task SendJObjectAfterEncryptionAsync(JObject obj, CancellationToken cancellationToken)
        {
            if (Socket == null) throw new InvalidOperationException("Websocket is not connected");
            var bytes = Encoding.UTF8.GetBytes(Crypt.Value.Encrypt(obj.ToString(Formatting.None)));
            await _sendLock.WaitAsync(cancellationToken).ConfigureAwait(false);
            try
            {
                await Socket.SendAsync(new ArraySegment<byte>(bytes), WebSocketMessageType.Text, true, cancellationToken).ConfigureAwait(false);
            }
            finally
            {
                _sendLock.Release();
            }
        }

        /// <summary>Called with the decrypted text of every text frame received.</summary>
        protected abstract void OnText(string text);

        /// <summary>Reads frames until the connection closes or fails.</summary>
        protected internal async Task ReceiveLoopAsync()
        {
            var buffer = new byte[16384];
            using var message = new MemoryStream();
            try
            {
                while (Socket.State == WebSocketState.Open)
                {
                    var result = await Socket.ReceiveAsync(new ArraySegment<byte>(buffer), Cancellation.Token).ConfigureAwait(false);
                    if (result.MessageType == WebSocketMessageType.Close)
                    {
                        await Socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).ConfigureAwait(false);
                        break;
                    }
                    message.Write(buffer, 0, result.Count);
                    if (!result.EndOfMessage) continue;
                    if (result.MessageType == WebSocketMessageType.Text)
                    {
                        try
                        {
                            OnText(Crypt.Value.Decrypt(Encoding.UTF8.GetString(message.GetBuffer(), 0, (int)message.Length)));
                        }
                        catch (Exception ex)
                        {
                            Logger?.GetLogWrapper()?.LogError(ex);
                        }
                    }
                    message.SetLength(0);
                }
            }
            catch (Exception ex) when (ex is WebSocketException || ex is OperationCanceledException || ex is IOException || ex is ObjectDisposedException)
            {
                Logger?.GetLogWrapper()?.LogDebug($"Websocket {WebSocketServiceID} closed: {ex.Message}");
            }
        }

        public virtual void Dispose()
        {
            Cancellation.Cancel();
            Socket?.Abort();
        }
    }
}
