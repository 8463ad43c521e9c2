// Stand-in for the NModbus4 package: only the members SiMon calls; written for this project, not the
// package's code. It does real Modbus TCP (MBAP header + PDU) for function codes 1,2,3,4,5,6,16, so a
// master and a slave talk over a TCP socket (here 127.0.0.1).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using Modbus.Data;
using Modbus.IO;
using Modbus.Message;

namespace Modbus.IO
{
    /// <summary>Frames requests over one TcpClient; Dispose closes the client.</summary>
    public class ModbusTransport : IDisposable
    {
        private readonly TcpClient _client;
        private readonly SemaphoreSlim _lock = new SemaphoreSlim(1, 1);
        private ushort _transactionId;

        internal ModbusTransport(TcpClient client) { _client = client; }

        /// <summary>Sends one PDU and returns the answer PDU (function code first).</summary>
        internal async Task<byte[]> RequestAsync(byte unitId, byte[] pdu)
        {
            await _lock.WaitAsync().ConfigureAwait(false);
            try
            {
                if (!_client.Connected) throw new InvalidOperationException("Modbus transport is not connected.");
                var stream = _client.GetStream();
                ushort tid = ++_transactionId;
                await stream.WriteAsync(Frame.Build(tid, unitId, pdu)).ConfigureAwait(false);
                int timeout = _client.ReceiveTimeout > 0 ? _client.ReceiveTimeout : Timeout.Infinite;
                using var cts = new CancellationTokenSource(timeout);
                while (true)
                {
                    (ushort rtid, byte _, byte[] rpdu) = await Frame.ReadAsync(stream, cts.Token).ConfigureAwait(false);
                    if (rtid != tid) continue; // late answer to an earlier, timed-out request
                    // An exception answer from the slave throws a plain Exception carrying the
                    // function and exception code, whereas NModbus4 throws its own SlaveException
                    // type for it.
                    if ((rpdu[0] & 0x80) != 0)
                        throw new Exception($"Modbus slave exception: function {rpdu[0] & 0x7F}, code {rpdu[1]}.");
                    if (rpdu[0] != pdu[0]) throw new IOException("Modbus answer has another function code.");
                    return rpdu;
                }
            }
            catch (OperationCanceledException)
            {
                throw new IOException("Modbus slave did not answer in time.");
            }
            finally { _lock.Release(); }
        }

        public void Dispose() { _client.Close(); }
    }

    internal static class Frame
    {
        internal static byte[] Build(ushort tid, byte unit, byte[] pdu)
        {
            var f = new byte[7 + pdu.Length];
            f[0] = (byte)(tid >> 8); f[1] = (byte)tid;          // transaction id
            f[4] = (byte)((pdu.Length + 1) >> 8); f[5] = (byte)(pdu.Length + 1); // protocol id 0, length
            f[6] = unit;
            pdu.CopyTo(f, 7);
            return f;
        }

        /// <summary>Reads one MBAP frame; Nothing (null pdu) at end of stream.</summary>
        internal static async Task<(ushort, byte, byte[])> ReadAsync(Stream s, CancellationToken ct)
        {
            var head = new byte[7];
            if (!await FillAsync(s, head, ct).ConfigureAwait(false)) return (0, 0, null);
            int len = (head[4] << 8 | head[5]) - 1;
            if (len < 1 || len > 253) throw new IOException("Bad Modbus frame length.");
            var pdu = new byte[len];
            if (!await FillAsync(s, pdu, ct).ConfigureAwait(false)) throw new IOException("Modbus connection closed.");
            return ((ushort)(head[0] << 8 | head[1]), head[6], pdu);
        }

        private static async Task<bool> FillAsync(Stream s, byte[] buf, CancellationToken ct)
        {
            int got = 0;
            while (got < buf.Length)
            {
                int n = await s.ReadAsync(buf.AsMemory(got), ct).ConfigureAwait(false);
                if (n == 0) { if (got == 0) return false; throw new IOException("Modbus connection closed."); }
                got += n;
            }
            return true;
        }

        internal static ushort U16(byte[] b, int i) => (ushort)(b[i] << 8 | b[i + 1]);
    }
}

namespace Modbus.Message
{
    public interface IModbusMessage
    {
        byte FunctionCode { get; }
        byte SlaveAddress { get; }
        /// <summary>Slave address followed by the PDU.</summary>
        byte[] MessageFrame { get; }
    }

    /// <summary>A request as the slave received it; Data holds the written values (coil: 0xFF00 or 0).</summary>
    public class ModbusRequestMessage : IModbusMessage
    {
        internal ModbusRequestMessage(byte unit, byte[] pdu, ushort[] data)
        {
            SlaveAddress = unit;
            MessageFrame = new[] { unit }.Concat(pdu).ToArray();
            Data = new ReadOnlyCollection<ushort>(data ?? Array.Empty<ushort>());
        }
        public byte FunctionCode => MessageFrame[1];
        public byte SlaveAddress { get; }
        public byte[] MessageFrame { get; }
        public ReadOnlyCollection<ushort> Data { get; }
    }
}

namespace Modbus.Data
{
    /// <summary>Values of one table; index = Modbus address + 1 (index 0 is unused).</summary>
    public class ModbusDataCollection<T> : Collection<T>
    {
        internal ModbusDataCollection() : base(new List<T>(new T[65537])) { }
    }

    public class DataStore
    {
        public ModbusDataCollection<bool> CoilDiscretes { get; } = new ModbusDataCollection<bool>();
        public ModbusDataCollection<bool> InputDiscretes { get; } = new ModbusDataCollection<bool>();
        public ModbusDataCollection<ushort> HoldingRegisters { get; } = new ModbusDataCollection<ushort>();
        public ModbusDataCollection<ushort> InputRegisters { get; } = new ModbusDataCollection<ushort>();
    }
}

namespace Modbus.Device
{
    public abstract class ModbusDevice : IDisposable
    {
        internal ModbusDevice(ModbusTransport transport) { Transport = transport; }
        public ModbusTransport Transport { get; private set; }
        public void Dispose() { Transport?.Dispose(); Transport = null; }
    }

    public abstract class ModbusMaster : ModbusDevice
    {
        internal ModbusMaster(ModbusTransport transport) : base(transport) { }

        private async Task<byte[]> SendAsync(byte slaveAddress, params byte[] pdu)
        {
            var t = Transport ?? throw new InvalidOperationException("Modbus master is disposed.");
            return await t.RequestAsync(slaveAddress, pdu).ConfigureAwait(false);
        }

        private static byte[] ReadPdu(byte fc, ushort start, ushort count) =>
            new[] { fc, (byte)(start >> 8), (byte)start, (byte)(count >> 8), (byte)count };

        private async Task<bool[]> ReadBitsAsync(byte fc, byte slaveAddress, ushort startAddress, ushort numberOfPoints)
        {
            var r = await SendAsync(slaveAddress, ReadPdu(fc, startAddress, numberOfPoints)).ConfigureAwait(false);
            var result = new bool[numberOfPoints];
            for (int i = 0; i < numberOfPoints; i++) result[i] = (r[2 + i / 8] >> (i % 8) & 1) == 1;
            return result;
        }

        private async Task<ushort[]> ReadRegistersAsync(byte fc, byte slaveAddress, ushort startAddress, ushort numberOfPoints)
        {
            var r = await SendAsync(slaveAddress, ReadPdu(fc, startAddress, numberOfPoints)).ConfigureAwait(false);
            var result = new ushort[numberOfPoints];
            for (int i = 0; i < numberOfPoints; i++) result[i] = Frame.U16(r, 2 + 2 * i);
            return result;
        }

        /// <summary>
        /// No range check is made before sending. NModbus4's master throws ArgumentException for
        /// more than 2000 bits or 125 registers. Here the request goes out, the slave answers
        /// exception code 2, and the caller gets a plain Exception instead.
        /// </summary>
        public Task<bool[]> ReadCoilsAsync(byte slaveAddress, ushort startAddress, ushort numberOfPoints) => ReadBitsAsync(1, slaveAddress, startAddress, numberOfPoints);
        public Task<bool[]> ReadInputsAsync(byte slaveAddress, ushort startAddress, ushort numberOfPoints) => ReadBitsAsync(2, slaveAddress, startAddress, numberOfPoints);
        public Task<ushort[]> ReadHoldingRegistersAsync(byte slaveAddress, ushort startAddress, ushort numberOfPoints) => ReadRegistersAsync(3, slaveAddress, startAddress, numberOfPoints);
        public Task<ushort[]> ReadInputRegistersAsync(byte slaveAddress, ushort startAddress, ushort numberOfPoints) => ReadRegistersAsync(4, slaveAddress, startAddress, numberOfPoints);

        public Task WriteSingleCoilAsync(byte slaveAddress, ushort coilAddress, bool value) =>
            SendAsync(slaveAddress, 5, (byte)(coilAddress >> 8), (byte)coilAddress, (byte)(value ? 0xFF : 0), 0);

        public Task WriteSingleRegisterAsync(byte slaveAddress, ushort registerAddress, ushort value) =>
            SendAsync(slaveAddress, 6, (byte)(registerAddress >> 8), (byte)registerAddress, (byte)(value >> 8), (byte)value);

        public Task WriteMultipleRegistersAsync(byte slaveAddress, ushort startAddress, ushort[] data)
        {
            var pdu = new List<byte> { 16, (byte)(startAddress >> 8), (byte)startAddress, (byte)(data.Length >> 8), (byte)data.Length, (byte)(data.Length * 2) };
            foreach (var v in data) { pdu.Add((byte)(v >> 8)); pdu.Add((byte)v); }
            return SendAsync(slaveAddress, pdu.ToArray());
        }
    }

    public class ModbusIpMaster : ModbusMaster
    {
        private ModbusIpMaster(ModbusTransport transport) : base(transport) { }
        public static ModbusIpMaster CreateIp(TcpClient tcpClient) => new ModbusIpMaster(new ModbusTransport(tcpClient));
    }

    public class ModbusSlaveRequestEventArgs : EventArgs
    {
        internal ModbusSlaveRequestEventArgs(IModbusMessage message) { Message = message; }
        public IModbusMessage Message { get; }
    }

    /// <summary>
    /// Answers Modbus TCP requests from its DataStore. Slaves created on the same TcpListener share it:
    /// a request goes to the slave whose unit id it names (or to the only slave).
    /// ModbusSlaveRequestReceived is raised before a request is applied, WriteComplete after a write.
    /// </summary>
    public class ModbusTcpSlave : IDisposable
    {
        private static readonly ConcurrentDictionary<TcpListener, List<ModbusTcpSlave>> Groups = new();
        private readonly TcpListener _listener;
        private readonly List<TcpClient> _clients = new();

        private ModbusTcpSlave(byte unitId, TcpListener tcpListener) { UnitId = unitId; _listener = tcpListener; }

        public byte UnitId { get; }
        public DataStore DataStore { get; set; } = new DataStore();
        public event EventHandler<ModbusSlaveRequestEventArgs> ModbusSlaveRequestReceived;
        public event EventHandler<ModbusSlaveRequestEventArgs> WriteComplete;

        public static ModbusTcpSlave CreateTcp(byte unitId, TcpListener tcpListener)
        {
            var slave = new ModbusTcpSlave(unitId, tcpListener);
            var group = Groups.GetOrAdd(tcpListener, _ => new List<ModbusTcpSlave>());
            lock (group) group.Add(slave);
            return slave;
        }

        /// <summary>Starts the listener and serves connections until the listener is stopped.</summary>
        public async Task ListenAsync()
        {
            lock (_listener) { if (!_listener.Server.IsBound) _listener.Start(); }
            while (true)
            {
                TcpClient client;
                try { client = await _listener.AcceptTcpClientAsync().ConfigureAwait(false); }
                catch (Exception e) when (e is ObjectDisposedException || e is SocketException || e is InvalidOperationException) { break; }
                lock (_clients) _clients.Add(client);
                _ = Task.Run(() => ServeAsync(client));
            }
            Dispose(); // a stopped slave drops its masters
        }

        /// <summary>Leaves the listener's group and drops the slave's masters.</summary>
        public void Dispose()
        {
            if (Groups.TryGetValue(_listener, out var g)) lock (g) g.Remove(this);
            lock (_clients) { _clients.ForEach(c => c.Close()); _clients.Clear(); }
        }

        private async Task ServeAsync(TcpClient client)
        {
            using (client)
            {
                try
                {
                    var stream = client.GetStream();
                    while (true)
                    {
                        var (tid, unit, pdu) = await Frame.ReadAsync(stream, CancellationToken.None).ConfigureAwait(false);
                        if (pdu == null) break;
                        ModbusTcpSlave target;
                        var group = Groups.TryGetValue(_listener, out var g) ? g : new List<ModbusTcpSlave> { this };
                        lock (group) target = group.FirstOrDefault(s => s.UnitId == unit) ?? (group.Count == 1 ? group[0] : null);
                        byte[] answer = target == null ? new byte[] { (byte)(pdu[0] | 0x80), 0x0B } : target.Apply(unit, pdu);
                        await stream.WriteAsync(Frame.Build(tid, unit, answer)).ConfigureAwait(false);
                    }
                }
                catch (IOException) { }
                catch (ObjectDisposedException) { }
                catch (InvalidOperationException) { }
            }
            lock (_clients) _clients.Remove(client);
        }

        private byte[] Apply(byte unit, byte[] pdu)
        {
            lock (this)
            {
                byte fc = pdu[0];
                // Only functions 1 to 6 and 16 are served. Any other function, such as 15 (write
                // multiple coils) or 23 (read/write multiple registers), is answered with
                // exception code 1, although the NModbus4 slave handles 15 and 23.
                if (pdu.Length < 5 || !(fc >= 1 && fc <= 6 || fc == 16)) return new byte[] { (byte)(fc | 0x80), 0x01 };
                ushort addr = Frame.U16(pdu, 1), countOrValue = Frame.U16(pdu, 3);
                ushort[] written = null;
                if (fc == 16)
                {
                    written = new ushort[countOrValue];
                    if (pdu.Length < 6 + 2 * written.Length) return new byte[] { (byte)(fc | 0x80), 0x03 };
                    for (int i = 0; i < written.Length; i++) written[i] = Frame.U16(pdu, 6 + 2 * i);
                }
                else if (fc == 5 || fc == 6) written = new[] { countOrValue };
                int count = fc <= 4 || fc == 16 ? countOrValue : 1;
                if (addr + count > 65536 || (fc <= 4 && (count < 1 || count > (fc <= 2 ? 2000 : 125))))
                    return new byte[] { (byte)(fc | 0x80), 0x02 };

                var message = new ModbusRequestMessage(unit, pdu, written);
                ModbusSlaveRequestReceived?.Invoke(this, new ModbusSlaveRequestEventArgs(message));
                var ds = DataStore;
                switch (fc)
                {
                    case 1:
                    case 2:
                        {
                            var table = fc == 1 ? ds.CoilDiscretes : ds.InputDiscretes;
                            var r = new byte[2 + (count + 7) / 8];
                            r[0] = fc; r[1] = (byte)(r.Length - 2);
                            for (int i = 0; i < count; i++) if (table[addr + 1 + i]) r[2 + i / 8] |= (byte)(1 << (i % 8));
                            return r;
                        }
                    case 3:
                    case 4:
                        {
                            var table = fc == 3 ? ds.HoldingRegisters : ds.InputRegisters;
                            var r = new byte[2 + 2 * count];
                            r[0] = fc; r[1] = (byte)(2 * count);
                            for (int i = 0; i < count; i++) { ushort v = table[addr + 1 + i]; r[2 + 2 * i] = (byte)(v >> 8); r[3 + 2 * i] = (byte)v; }
                            return r;
                        }
                    case 5:
                        if (countOrValue != 0xFF00 && countOrValue != 0) return new byte[] { (byte)(fc | 0x80), 0x03 };
                        ds.CoilDiscretes[addr + 1] = countOrValue == 0xFF00;
                        break;
                    default: // 6 and 16
                        for (int i = 0; i < written.Length; i++) ds.HoldingRegisters[addr + 1 + i] = written[i];
                        break;
                }
                WriteComplete?.Invoke(this, new ModbusSlaveRequestEventArgs(message));
                return pdu.Take(5).ToArray(); // 5 and 6 echo the request, 16 answers address and count
            }
        }
    }
}
