// Stand-in for the BACnet package (System.IO.BACnet): only the members SiMon calls; written for this
// project, not the package's code. No BACnet device can be had here and nothing goes on the network
// (no UDP, no broadcasts). Started BacnetClients of this process form an in-memory BACnet/IP network
// instead: each gets the address 127.0.0.<n>:<port>, Who-Is/I-Am reach all the others, and confirmed
// requests (ReadProperty, WriteProperty, SubscribeCOV) go to the client at the given address, whose
// handlers answer through ReadPropertyResponse, SimpleAckResponse or ErrorResponse. A request to an
// address where no client runs fails like a device that does not answer. BBMDs and foreign-device
// registration concern other networks and do nothing.
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace System.IO.BACnet
{
    /// <summary>The broadcast management part of the transport; BBMD peers are only kept.</summary>
    public class BVLC
    {
        internal readonly List<(IPEndPoint, IPAddress)> Peers = new();
        public void AddBBMDPeer(IPEndPoint bbmd, IPAddress mask) { lock (Peers) Peers.Add((bbmd, mask)); }
    }

    public class BacnetIpUdpProtocolTransport : IDisposable
    {
        /// <summary>
        /// Only the port is kept. useExclusivePort, dontFragment, maxPayload and localEndpointIp
        /// are ignored here, whereas the library's transport uses them when it sets up its UDP
        /// socket.
        /// </summary>
        public BacnetIpUdpProtocolTransport(int port, bool useExclusivePort = false, bool dontFragment = false, int maxPayload = 1472, string localEndpointIp = "")
        {
            Port = port;
        }
        public int Port { get; }
        public BVLC Bvlc { get; } = new BVLC();
        /// <summary>
        /// This releases nothing because the stub holds no socket, unlike the library's transport,
        /// which closes its UDP socket.
        /// </summary>
        public void Dispose() { }
    }

    public class BacnetClient : IDisposable
    {
        public delegate void WhoIsHandler(BacnetClient sender, BacnetAddress adr, int lowLimit, int highLimit);
        public delegate void IamHandler(BacnetClient sender, BacnetAddress adr, uint deviceId, uint maxAPDU, BacnetSegmentations segmentation, ushort vendorId);
        public delegate void WhoHasHandler(BacnetClient sender, BacnetAddress adr, int lowLimit, int highLimit, BacnetObjectId? objId, string objName);
        public delegate void ReadPropertyRequestHandler(BacnetClient sender, BacnetAddress adr, byte invokeId, BacnetObjectId objectId, BacnetPropertyReference property, BacnetMaxSegments maxSegments);
        public delegate void WritePropertyRequestHandler(BacnetClient sender, BacnetAddress adr, byte invokeId, BacnetObjectId objectId, BacnetPropertyValue value, BacnetMaxSegments maxSegments);
        public delegate void SubscribeCOVRequestHandler(BacnetClient sender, BacnetAddress adr, byte invokeId, uint subscriberProcessIdentifier, BacnetObjectId monitoredObjectIdentifier, bool cancellationRequest, bool issueConfirmedNotifications, uint lifetime, BacnetMaxSegments maxSegments);
        public delegate void SubscribeCOVPropertyRequestHandler(BacnetClient sender, BacnetAddress adr, byte invokeId, uint subscriberProcessIdentifier, BacnetObjectId monitoredObjectIdentifier, BacnetPropertyReference monitoredProperty, bool cancellationRequest, bool issueConfirmedNotifications, uint lifetime, float covIncrement, BacnetMaxSegments maxSegments);
        public delegate void COVNotificationHandler(BacnetClient sender, BacnetAddress adr, byte invokeId, uint subscriberProcessIdentifier, BacnetObjectId initiatingDeviceIdentifier, BacnetObjectId monitoredObjectIdentifier, uint timeRemaining, bool needConfirm, ICollection<BacnetPropertyValue> values, BacnetMaxSegments maxSegments);
        public delegate void EventNotificationCallbackHandler(BacnetClient sender, BacnetAddress adr, byte invokeId, BacnetEventNotificationData eventData, bool needConfirm);

        public event WhoIsHandler OnWhoIs;
        public event IamHandler OnIam;
        public event WhoHasHandler OnWhoHas { add { } remove { } } // nobody here sends Who-Has
        public event ReadPropertyRequestHandler OnReadPropertyRequest;
        public event WritePropertyRequestHandler OnWritePropertyRequest;
        public event SubscribeCOVRequestHandler OnSubscribeCOV;
        public event SubscribeCOVPropertyRequestHandler OnSubscribeCOVProperty { add { } remove { } } // nobody here sends it
        public event COVNotificationHandler OnCOVNotification;
        public event EventNotificationCallbackHandler OnEventNotify { add { } remove { } } // nobody here sends events

        private static readonly List<BacnetClient> Network = new();
        private static int _lastHost;
        private readonly Dictionary<byte, TaskCompletionSource<IList<BacnetValue>>> _pending = new();
        private byte _lastInvokeId;
        private BacnetAddress _address;

        /// <summary>
        /// The retries argument is dropped, so a request here waits once for Timeout milliseconds.
        /// The library resends an unanswered confirmed request up to retries times before giving
        /// up.
        /// </summary>
        public BacnetClient(BacnetIpUdpProtocolTransport transport, int timeout = 1000, int retries = 3)
        {
            Transport = transport;
            Timeout = timeout;
        }

        public BacnetIpUdpProtocolTransport Transport { get; }
        public int Timeout { get; set; }
        public ushort VendorId { get; set; } = 260;

        public void Start()
        {
            lock (Network)
            {
                if (Network.Contains(this)) return;
                _lastHost = _lastHost % 254 + 1;
                _address = new BacnetAddress(BacnetAddressTypes.IP, $"127.0.0.{_lastHost}:{Transport.Port}");
                Network.Add(this);
            }
        }

        public void Dispose() { lock (Network) Network.Remove(this); }

        private BacnetClient[] Others() { lock (Network) return Network.Where(c => c != this).ToArray(); }
        private static BacnetClient At(BacnetAddress adr) { lock (Network) return Network.FirstOrDefault(c => c._address.Equals(adr)); }

        private static void Post(Action send) => ThreadPool.QueueUserWorkItem(_ => { try { send(); } catch { } });

        public void WhoIs(int lowLimit = -1, int highLimit = -1, BacnetAddress receiver = null)
        {
            foreach (var c in receiver == null ? Others() : new[] { At(receiver) }.Where(c => c != null))
                Post(() => c.OnWhoIs?.Invoke(c, _address, lowLimit, highLimit));
        }

        public void RemoteWhoIs(string bbmdIp, int port = 0xBAC0, int lowLimit = -1, int highLimit = -1) { }
        public void RegisterAsForeignDevice(string bbmdIp, short ttl, int port = 0xBAC0) { }

        public void Iam(uint deviceId, BacnetSegmentations segmentation = BacnetSegmentations.SEGMENTATION_BOTH, BacnetAddress receiver = null)
        {
            foreach (var c in receiver == null ? Others() : new[] { At(receiver) }.Where(c => c != null))
                Post(() => c.OnIam?.Invoke(c, _address, deviceId, 1476, segmentation, VendorId));
        }

        /// <summary>
        /// This sends nothing here, while the library broadcasts an I-Have for the object.
        /// </summary>
        public void IHave(BacnetObjectId deviceId, BacnetObjectId objId, string objName) { }

        /// <summary>Sends a confirmed request and waits Timeout ms for its answer.</summary>
        private bool Request(BacnetAddress adr, Action<BacnetClient, byte> send, out IList<BacnetValue> answer)
        {
            answer = null;
            var target = _address == null ? null : At(adr);
            if (target == null) return false;
            var done = new TaskCompletionSource<IList<BacnetValue>>(TaskCreationOptions.RunContinuationsAsynchronously);
            byte id;
            lock (_pending) { id = ++_lastInvokeId; _pending[id] = done; }
            Post(() => send(target, id));
            bool answered = done.Task.Wait(Timeout);
            lock (_pending) _pending.Remove(id);
            if (!answered || done.Task.Result == null) return false;
            answer = done.Task.Result;
            return true;
        }

        private static void Answer(BacnetAddress adr, byte invokeId, IList<BacnetValue> result)
        {
            var requester = At(adr);
            if (requester == null) return;
            TaskCompletionSource<IList<BacnetValue>> done;
            lock (requester._pending) requester._pending.TryGetValue(invokeId, out done);
            done?.TrySetResult(result);
        }

        /// <summary>
        /// The invokeId argument is ignored here, and Request always takes the next value of its
        /// own per-client counter. The library uses a non-zero invokeId as given.
        /// </summary>
        public bool ReadPropertyRequest(BacnetAddress adr, BacnetObjectId objectId, BacnetPropertyIds propertyId, out IList<BacnetValue> valueList, byte invokeId = 0, uint arrayIndex = uint.MaxValue) =>
            Request(adr, (t, id) => t.OnReadPropertyRequest?.Invoke(t, _address, id, objectId, new BacnetPropertyReference((uint)propertyId, arrayIndex), BacnetMaxSegments.MAX_SEG0), out valueList);

        public bool WritePropertyRequest(BacnetAddress adr, BacnetObjectId objectId, BacnetPropertyIds propertyId, IEnumerable<BacnetValue> valueList, byte invokeId = 0)
        {
            var value = new BacnetPropertyValue { property = new BacnetPropertyReference((uint)propertyId, uint.MaxValue), value = valueList.ToList(), priority = 16 };
            return Request(adr, (t, id) => t.OnWritePropertyRequest?.Invoke(t, _address, id, objectId, value, BacnetMaxSegments.MAX_SEG0), out _);
        }

        public bool SubscribeCOVRequest(BacnetAddress adr, BacnetObjectId objectId, uint subscribeId, bool cancel, bool issueConfirmedNotifications, uint lifetime, byte invokeId = 0) =>
            Request(adr, (t, id) => t.OnSubscribeCOV?.Invoke(t, _address, id, subscribeId, objectId, cancel, issueConfirmedNotifications, lifetime, BacnetMaxSegments.MAX_SEG0), out _);

        public Segmentation GetSegmentBuffer(BacnetMaxSegments maxSegments) => new Segmentation();

        public void ReadPropertyResponse(BacnetAddress adr, byte invokeId, Segmentation segmentation, BacnetObjectId objectId, BacnetPropertyReference property, IEnumerable<BacnetValue> value) =>
            Answer(adr, invokeId, value?.ToList() ?? new List<BacnetValue>());

        public void SimpleAckResponse(BacnetAddress adr, BacnetConfirmedServices service, byte invokeId) => Answer(adr, invokeId, new List<BacnetValue>());

        public void ErrorResponse(BacnetAddress adr, BacnetConfirmedServices service, byte invokeId, BacnetErrorClasses errorClass, BacnetErrorCodes errorCode) =>
            Answer(adr, invokeId, null);

        /// <summary>Sends a COV notification to the subscriber at adr; False if nobody is there.</summary>
        public bool Notify(BacnetAddress adr, uint subscriberProcessIdentifier, uint initiatingDeviceIdentifier, BacnetObjectId monitoredObjectIdentifier, uint timeRemaining, bool issueConfirmedNotifications, IList<BacnetPropertyValue> values)
        {
            // This returns true as soon as the notification is queued and passes invoke id 0. It
            // does not wait even when issueConfirmedNotifications is set, whereas the library
            // sends a confirmed notification as a request and returns false if no acknowledgement
            // comes.
            var target = At(adr);
            if (target == null || _address == null) return false;
            var device = new BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, initiatingDeviceIdentifier);
            Post(() => target.OnCOVNotification?.Invoke(target, _address, 0, subscriberProcessIdentifier, device, monitoredObjectIdentifier, timeRemaining, issueConfirmedNotifications, values, BacnetMaxSegments.MAX_SEG0));
            return true;
        }
    }
}
