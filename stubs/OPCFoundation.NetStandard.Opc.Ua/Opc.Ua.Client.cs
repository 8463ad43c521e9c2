// Stand-in for the OPCFoundation.NetStandard.Opc.Ua package (namespace Opc.Ua.Client): only the
// members SiMon calls; written for this project, not the package's code. No OPC UA server can be had
// here and nothing goes on the network. An endpoint on 127.0.0.1/localhost reaches a server simulated
// in memory (one per port, shared by all sessions of this process): written values are kept per node,
// and monitored items get the node's value when their subscription is created and on every write.
// An endpoint on any other host acts like an absent server: SelectEndpoint fails after a timeout.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Opc.Ua.Client
{
    internal sealed class SimulatedServer
    {
        private static readonly Dictionary<string, SimulatedServer> Servers = new();
        internal readonly Dictionary<NodeId, object> Values = new();
        internal readonly List<MonitoredItem> Monitored = new();

        internal static SimulatedServer For(string endpointUrl)
        {
            var uri = new Uri(endpointUrl);
            lock (Servers)
            {
                string key = uri.Port.ToString();
                if (!Servers.TryGetValue(key, out var s)) Servers[key] = s = new SimulatedServer();
                return s;
            }
        }
    }

    public static class CoreClientUtils
    {
        public static EndpointDescription SelectEndpoint(string discoveryUrl, bool useSecurity, int operationTimeout)
        {
            var uri = new Uri(discoveryUrl);
            // useSecurity is ignored and no discovery request is sent, while the real
            // CoreClientUtils queries the server's endpoints and can pick a secured one. Here a
            // loopback URL always succeeds, and any other host throws TimeoutException after
            // sleeping for the smaller of operationTimeout and two seconds.
            if (!uri.IsLoopback)
            {
                Thread.Sleep(Math.Min(operationTimeout, 2000)); // an absent server: no answer
                throw new TimeoutException($"OPC UA server {discoveryUrl} does not answer.");
            }
            return new EndpointDescription { EndpointUrl = discoveryUrl };
        }
    }

    public class Session
    {
        private readonly SimulatedServer _server;
        private readonly List<Subscription> _subscriptions = new();

        private Session(SimulatedServer server) { _server = server; }

        /// <summary>
        /// Every argument except the endpoint URL is ignored, so configuration, identity and
        /// session timeout have no effect. The real Session.Create opens a channel to the server
        /// instead.
        /// </summary>
        public static Task<Session> Create(ApplicationConfiguration configuration, ConfiguredEndpoint endpoint, bool updateBeforeConnect,
            string sessionName, uint sessionTimeout, UserIdentity identity, IList<string> preferredLocales) =>
            Task.FromResult(new Session(SimulatedServer.For(endpoint.Description.EndpointUrl)));

        public Subscription DefaultSubscription { get; } = new Subscription();
        public List<Subscription> Subscriptions { get { lock (_subscriptions) return _subscriptions.ToList(); } }

        public void AddSubscription(Subscription subscription)
        {
            subscription.Session = this;
            lock (_subscriptions) _subscriptions.Add(subscription);
        }

        internal void Register(IEnumerable<MonitoredItem> items)
        {
            var initial = new List<(MonitoredItem, object)>();
            lock (_server)
                foreach (var item in items)
                {
                    _server.Monitored.Add(item);
                    if (_server.Values.TryGetValue(item.StartNodeId, out var v)) initial.Add((item, v));
                }
            foreach (var (item, v) in initial) item.Deliver(v);
        }

        /// <summary>Keeps each value at its node; every write answers Good.</summary>
        public void Write(RequestHeader requestHeader, WriteValueCollection nodesToWrite, out StatusCodeCollection results, out DiagnosticInfoCollection diagnosticInfos)
        {
            results = new StatusCodeCollection();
            diagnosticInfos = new DiagnosticInfoCollection();
            var changed = new List<(MonitoredItem, object)>();
            lock (_server)
                foreach (var w in nodesToWrite)
                {
                    object v = w.Value?.Value;
                    _server.Values[w.NodeId] = v;
                    changed.AddRange(_server.Monitored.Where(m => m.StartNodeId == w.NodeId).Select(m => (m, v)));
                    results.Add(StatusCodes.Good);
                }
            foreach (var (item, v) in changed) item.Deliver(v);
        }

        public void Close()
        {
            lock (_server)
                foreach (var s in Subscriptions) _server.Monitored.RemoveAll(m => s.MonitoredItems.Contains(m));
        }
    }

    public class Subscription
    {
        private readonly List<MonitoredItem> _items = new();

        public Subscription() { }
        public Subscription(Subscription template) { PublishingInterval = template.PublishingInterval; }

        public int PublishingInterval { get; set; } = 1000;
        public Session Session { get; internal set; }
        public IEnumerable<MonitoredItem> MonitoredItems => _items.ToList();

        public void AddItems(IEnumerable<MonitoredItem> monitoredItems) => _items.AddRange(monitoredItems);

        public void Create()
        {
            if (Session == null) throw new InvalidOperationException("Subscription is not added to a session.");
            Session.Register(_items);
        }
    }

    public delegate void MonitoredItemNotificationEventHandler(MonitoredItem monitoredItem, MonitoredItemNotificationEventArgs e);

    public class MonitoredItemNotificationEventArgs : EventArgs { }

    public class MonitoredItem
    {
        private readonly Queue<DataValue> _values = new();

        public NodeId StartNodeId { get; set; }
        public event MonitoredItemNotificationEventHandler Notification;

        public IList<DataValue> DequeueValues()
        {
            lock (_values)
            {
                var list = _values.ToList();
                _values.Clear();
                return list;
            }
        }

        internal void Deliver(object value)
        {
            lock (_values) _values.Enqueue(new DataValue { Value = value });
            ThreadPool.QueueUserWorkItem(_ => Notification?.Invoke(this, new MonitoredItemNotificationEventArgs()));
        }
    }
}
