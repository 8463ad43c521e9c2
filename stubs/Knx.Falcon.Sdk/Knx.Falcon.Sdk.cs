// Stand-in for the Knx.Falcon.Sdk package: only the members SiMon calls; written for this project, not
// the package's code. No KNX IP gateway can be had here and nothing goes on the network. A gateway
// "at" 127.0.0.1/localhost is simulated in memory: every Bus connected to the same ip:port sees the
// group values the others write, and a read request is answered with the last value written to that
// group address. Any other gateway address acts like an absent one: Connect fails after a timeout.
// Values are not encoded to KNX telegrams; a datapoint type keeps the .NET value, except DPT 1 and 2,
// which carry the bit as 0 or 1.
using System;
using System.Collections.Generic;
using System.Threading;
using Knx.Bus.Common;
using Knx.Bus.Common.Configuration;

namespace Knx.Bus.Common
{
    public enum BusConnectionStatus { Disconnected = 0, Connected = 1 }

    public enum Priority { System = 0, Alarm = 1, High = 2, Low = 3 }

    /// <summary>A group address given as "main/middle/sub", "main/sub" or a number.</summary>
    public sealed class GroupAddress : IEquatable<GroupAddress>
    {
        public GroupAddress(string address)
        {
            var p = (address ?? "").Trim().Split('/');
            RawAddress = p.Length switch
            {
                3 => (ushort)(int.Parse(p[0]) << 11 | int.Parse(p[1]) << 8 | int.Parse(p[2])),
                2 => (ushort)(int.Parse(p[0]) << 11 | int.Parse(p[1])),
                _ => ushort.Parse(p[0])
            };
        }
        public ushort RawAddress { get; }
        public static implicit operator GroupAddress(string address) => new GroupAddress(address);
        public bool Equals(GroupAddress other) => other is not null && other.RawAddress == RawAddress;
        public override bool Equals(object obj) => Equals(obj as GroupAddress);
        public override int GetHashCode() => RawAddress;
        public static bool operator ==(GroupAddress a, GroupAddress b) => a is null ? b is null : a.Equals(b);
        public static bool operator !=(GroupAddress a, GroupAddress b) => !(a == b);
        public override string ToString() => $"{RawAddress >> 11}/{RawAddress >> 8 & 7}/{RawAddress & 0xFF}";
    }

    public sealed class GroupValue
    {
        internal GroupValue(object value) { Value = value; }
        internal object Value { get; }
        public override string ToString() => Convert.ToString(Value);
    }

    public class GroupValueEventArgs : EventArgs
    {
        internal GroupValueEventArgs(GroupAddress address, GroupValue value) { Address = address; Value = value; }
        public GroupAddress Address { get; }
        public GroupValue Value { get; }
    }

    public class KnxTime { }
    public class KnxDateTime { }
    public class KnxSceneInfo { }
    public class KnxSceneControl { }
}

namespace Knx.Bus.Common.Configuration
{
    public abstract class KnxIpConnectorParameters
    {
        protected KnxIpConnectorParameters(string hostAddress, int port) { HostAddress = hostAddress; Port = port; }
        public string HostAddress { get; }
        public int Port { get; }
    }

    public class KnxIpTunnelingConnectorParameters : KnxIpConnectorParameters
    {
        public KnxIpTunnelingConnectorParameters(string hostAddress, int port, bool natAware) : base(hostAddress, port) { NatAware = natAware; }
        public bool NatAware { get; }
    }
}

namespace Knx.Bus.Common.DatapointTypes
{
    public class DptBase
    {
        internal DptBase(int mainNumber, int subNumber) { MainNumber = mainNumber; SubNumber = subNumber; }
        public int MainNumber { get; }
        public int SubNumber { get; }
        private bool IsBit => MainNumber == 1 || MainNumber == 2;

        public GroupValue ToGroupValue(object value)
        {
            if (!IsBit) return new GroupValue(value);
            bool on = value is string s ? s != "0" && !s.Equals("false", StringComparison.OrdinalIgnoreCase) : Convert.ToDouble(value) != 0;
            return new GroupValue((byte)(on ? 1 : 0));
        }

        public object ToValue(GroupValue value) => value?.Value;
    }

    public class DptFactory
    {
        public DptBase Create(int mainNumber, int subNumber) => new DptBase(mainNumber, subNumber);
    }
}

namespace Knx.Falcon.Sdk
{
    public class Bus : IDisposable
    {
        private sealed class Line { public readonly List<Bus> Members = new(); public readonly Dictionary<GroupAddress, GroupValue> Values = new(); }
        private static readonly Dictionary<string, Line> Lines = new();
        private readonly KnxIpConnectorParameters _parameters;
        private Line _line;

        public Bus(KnxIpConnectorParameters connectorParameters) { _parameters = connectorParameters; }

        public BusConnectionStatus State { get; private set; } = BusConnectionStatus.Disconnected;
        public event Action<BusConnectionStatus> StateChanged;
        public event Action<GroupValueEventArgs> GroupValueReceived;

        public void Connect()
        {
            string host = (_parameters.HostAddress ?? "").Trim().ToLowerInvariant();
            if (host != "127.0.0.1" && host != "localhost")
            {
                Thread.Sleep(1000); // an absent gateway: no answer to the connect request
                throw new TimeoutException($"KNX gateway {_parameters.HostAddress}:{_parameters.Port} does not answer.");
            }
            lock (Lines)
            {
                string key = $"127.0.0.1:{_parameters.Port}";
                if (!Lines.TryGetValue(key, out _line)) Lines[key] = _line = new Line();
                if (!_line.Members.Contains(this)) _line.Members.Add(this);
            }
            SetState(BusConnectionStatus.Connected);
        }

        public void Disconnect()
        {
            lock (Lines) _line?.Members.Remove(this);
            _line = null;
            if (State != BusConnectionStatus.Disconnected) SetState(BusConnectionStatus.Disconnected);
        }

        public void Dispose() => Disconnect();

        /// <summary>Asks the group for its value; the answer comes through GroupValueReceived.</summary>
        public void SendReadValueRequest(GroupAddress address)
        {
            GroupValue value;
            lock (Lines) { CheckConnected(); _line.Values.TryGetValue(address, out value); }
            if (value != null) Deliver(new[] { this }, address, value);
        }

        public void WriteValue(GroupAddress address, GroupValue value, Priority priority)
        {
            Bus[] others;
            lock (Lines)
            {
                CheckConnected();
                _line.Values[address] = value;
                others = _line.Members.FindAll(b => b != this).ToArray();
            }
            Deliver(others, address, value);
        }

        private void CheckConnected()
        {
            if (_line == null) throw new InvalidOperationException("KNX bus is not connected.");
        }

        private static void Deliver(Bus[] buses, GroupAddress address, GroupValue value)
        {
            foreach (var b in buses)
                ThreadPool.QueueUserWorkItem(_ => b.GroupValueReceived?.Invoke(new GroupValueEventArgs(address, value)));
        }

        private void SetState(BusConnectionStatus state)
        {
            State = state;
            StateChanged?.Invoke(state);
        }
    }
}
