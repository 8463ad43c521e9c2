using System;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace WebSockets.Common
{
    /// <summary>Kind of peer on the other end of a connection.</summary>
    public enum enumSimonTyp
    {
        Unknown,
        Host,
        SimonClient
    }

    /// <summary>Base of every socket of this library (server-side service and clients).</summary>
    public abstract class WebSocketBase
    {
        public string WebSocketServiceID { get; set; } = Guid.NewGuid().ToString();
        public double PartnerWebsocketVersion { get; set; }
        public DateTime ConnectTimeStamp { get; set; } = DateTime.Now;
        public enumSimonTyp SimonClientType { get; set; }
        public bool ReceiveDKs { get; set; }

        public void SendJObjectAfterEncryption(JObject obj) => SendJObjectAfterEncryptionAsync(obj, CancellationToken.None).GetAwaiter().GetResult();

        public virtual Task SendJObjectAfterEncryptionAsync(JObject obj, CancellationToken cancellationToken) => Task.CompletedTask;
    }
}
