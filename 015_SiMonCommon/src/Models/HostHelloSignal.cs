/*
 * An observable record of a host that announced itself, holding its name, the endpoint it was
 * heard from, when it was last heard, and a port.
 */
namespace SiMon_Common.Models
{
    using System.Net;
    using CommunityToolkit.Mvvm.ComponentModel;
    using CommunityToolkit.Mvvm.Messaging.Messages;

    public partial class HostHelloSignal : ObservableObject
    {
        public HostHelloSignal(string hostname, IPEndPoint senderEndPoint, int port = 80)
        {
            Hostname = hostname;
            SenderEndPoint = senderEndPoint;
            // Local time of construction; callers refresh LastPing to track later pings.
            LastPing = System.DateTime.Now;
            // IPEndPoint.ToString includes the sender's port, while ReadableSenderIPOnly has the
            // address alone. Port is set separately and need not match the sender's port.
            ReadableSenderIP = senderEndPoint.ToString();
            ReadableSenderIPOnly = senderEndPoint.Address.ToString();
            Port = port;
        }

        public IPEndPoint SenderEndPoint { get; }

        [ObservableProperty]
        private string _Hostname = string.Empty;

        [ObservableProperty]
        private System.DateTime _LastPing;

        [ObservableProperty]
        private string _ReadableSenderIP = string.Empty;

        [ObservableProperty]
        private string _ReadableSenderIPOnly = string.Empty;

        [ObservableProperty]
        private int _Port = 80;
    }
}
