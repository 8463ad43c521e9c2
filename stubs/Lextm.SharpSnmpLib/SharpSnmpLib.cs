// Stand-in for the Lextm.SharpSnmpLib package: only the members SiMon calls; written for this project,
// not the package's code. It sends no SNMP packets. An agent at 127.0.0.1 is simulated in memory (one
// per port and community, shared by this process): Set keeps the values, Get returns them, and Get of
// an object never set fails with "noSuchName". An agent at any other address acts like an absent one:
// Get and Set wait for the timeout and then throw a TimeoutException.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;

namespace Lextm.SharpSnmpLib
{
    public enum VersionCode { V1 = 0, V2 = 1, V2U = 2, V3 = 3 }

    public interface ISnmpData { }

    public sealed class OctetString : ISnmpData
    {
        private readonly byte[] _raw;
        public OctetString(string content) { _raw = Encoding.UTF8.GetBytes(content ?? ""); }
        public OctetString(byte[] raw) { _raw = (byte[])raw.Clone(); }
        public byte[] GetRaw() => (byte[])_raw.Clone();
        public override string ToString() => Encoding.UTF8.GetString(_raw);
    }

    public sealed class Integer32 : ISnmpData
    {
        public Integer32(int value) { ToInt32 = value; }
        public int ToInt32 { get; }
        public override string ToString() => ToInt32.ToString();
    }

    public sealed class Null : ISnmpData
    {
        public override string ToString() => "Null";
    }

    public sealed class ObjectIdentifier : ISnmpData, IEquatable<ObjectIdentifier>
    {
        private readonly string _text;
        public ObjectIdentifier(string text)
        {
            var parts = (text ?? "").Trim().TrimStart('.').Split('.');
            if (parts.Length < 2 || !parts.All(p => uint.TryParse(p, out _))) throw new ArgumentException($"'{text}' is no object identifier.");
            _text = string.Join(".", parts.Select(uint.Parse));
        }
        public bool Equals(ObjectIdentifier other) => other is not null && other._text == _text;
        public override bool Equals(object obj) => Equals(obj as ObjectIdentifier);
        public override int GetHashCode() => _text.GetHashCode();
        public override string ToString() => _text;
    }

    public sealed class Variable
    {
        public Variable(ObjectIdentifier id, ISnmpData data) { Id = id; Data = data ?? new Null(); }
        public ObjectIdentifier Id { get; }
        public ISnmpData Data { get; }
        public override string ToString() => $"Variable: Id: {Id}; Data: {Data}";
    }
}

namespace Lextm.SharpSnmpLib.Messaging
{
    public static class Messenger
    {
        private static readonly Dictionary<(int, string, ObjectIdentifier), ISnmpData> Agents = new();

        public static IList<Variable> Get(VersionCode version, IPEndPoint endpoint, OctetString community, IList<Variable> variables, int timeout)
        {
            CheckAgent(endpoint, timeout);
            lock (Agents)
                return variables.Select(v => Agents.TryGetValue((endpoint.Port, community.ToString(), v.Id), out var data)
                    ? new Variable(v.Id, data)
                    : throw new InvalidOperationException($"SNMP error noSuchName for {v.Id} at {endpoint}.")).ToList();
        }

        public static IList<Variable> Set(VersionCode version, IPEndPoint endpoint, OctetString community, IList<Variable> variables, int timeout)
        {
            CheckAgent(endpoint, timeout);
            lock (Agents)
                foreach (var v in variables) Agents[(endpoint.Port, community.ToString(), v.Id)] = v.Data;
            return variables.ToList();
        }

        private static void CheckAgent(IPEndPoint endpoint, int timeout)
        {
            if (IPAddress.IsLoopback(endpoint.Address)) return;
            Thread.Sleep(Math.Max(0, timeout));
            throw new TimeoutException($"SNMP agent {endpoint} did not answer within {timeout} ms.");
        }
    }
}
