// Stand-in for the Beckhoff.TwinCAT.Ads package: only the members SiMon calls; written for this
// project, not the package's code. No ADS router or controller can be had here and nothing goes on the
// network. A client connected to the local net id (AmsNetId.Local, "127.0.0.1.1.1" or any net id that
// starts with "127.0.0.1") reaches a controller simulated in memory: process images per port and
// index group, shared by all clients of this process, zero until written. Any other net id acts like
// an unreachable target: Connect throws and reads/writes fail as not connected.
using System;
using System.Collections.Generic;

namespace TwinCAT.Ads
{
    public sealed class AmsNetId
    {
        private readonly string _id;
        public AmsNetId(string netId)
        {
            var parts = (netId ?? "").Split('.');
            if (parts.Length != 6 || !Array.TrueForAll(parts, p => byte.TryParse(p, out _)))
                throw new FormatException($"'{netId}' is no AmsNetId (six numbers 0-255 separated by dots).");
            _id = netId;
        }
        public static AmsNetId Local { get; } = new AmsNetId("127.0.0.1.1.1");
        internal bool IsLocal => _id.StartsWith("127.0.0.1.", StringComparison.Ordinal);
        public override string ToString() => _id;
    }

    public sealed class AmsAddress
    {
        internal AmsAddress(AmsNetId netId, int port) { NetId = netId; Port = port; }
        public AmsNetId NetId { get; }
        public int Port { get; }
        public override string ToString() => $"{NetId}:{Port}";
    }

    public class AdsClient : IDisposable
    {
        private static readonly Dictionary<(string, int, uint), byte[]> Images = new();

        public AmsAddress Address { get; private set; }
        public bool IsConnected { get; private set; }

        public void Connect(string netId, int port) => Connect(new AmsNetId(netId), port);

        public void Connect(AmsNetId netId, int port)
        {
            Address = new AmsAddress(netId, port);
            IsConnected = netId.IsLocal;
            if (!IsConnected) throw new InvalidOperationException($"ADS target {Address} is not reachable (no route).");
        }

        /// <summary>Fills the buffer from the index group at the offset; returns the bytes read.</summary>
        public int Read(uint indexGroup, uint indexOffset, byte[] readBuffer)
        {
            lock (Images)
            {
                var image = Image(indexGroup, indexOffset + (uint)readBuffer.Length);
                Array.Copy(image, indexOffset, readBuffer, 0, readBuffer.Length);
            }
            return readBuffer.Length;
        }

        public void Write(uint indexGroup, uint indexOffset, byte[] writeBuffer)
        {
            lock (Images)
            {
                var image = Image(indexGroup, indexOffset + (uint)writeBuffer.Length);
                Array.Copy(writeBuffer, 0, image, indexOffset, writeBuffer.Length);
            }
        }

        public void Close() { IsConnected = false; }
        public void Dispose() => Close();

        private byte[] Image(uint group, uint minSize)
        {
            if (!IsConnected) throw new InvalidOperationException("ADS client is not connected.");
            var key = (Address.NetId.ToString(), Address.Port, group);
            if (!Images.TryGetValue(key, out var image) || image.Length < minSize)
            {
                var bigger = new byte[Math.Max(minSize, 256)];
                image?.CopyTo(bigger, 0);
                Images[key] = image = bigger;
            }
            return image;
        }
    }
}
