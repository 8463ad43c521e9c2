// Stand-in for the Sharp7 package: only the members SiMon calls; written for this project, not the
// package's code. No PLC can be had here: S7Client makes no network traffic. A PLC "at" 127.0.0.1 or
// localhost is simulated in memory (data blocks shared by all clients of this process, zero until
// written); any other address behaves like an absent PLC (ConnectTo fails after a connect timeout).
// The S7 helpers convert values to and from the PLC's big-endian layout.
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;

namespace Sharp7
{
    public class S7Client
    {
        private const int ErrConnectionFailed = 0x0003, ErrNotConnected = 0x0009, ErrAddressOutOfRange = 0x0005;
        private static readonly Dictionary<(string, int), byte[]> DataBlocks = new();
        private string _plc;

        public int LastError { get; private set; }
        public bool Connected => _plc != null;

        public int ConnectTo(string Address, int Rack, int Slot)
        {
            string host = (Address ?? "").Trim().ToLowerInvariant();
            if (host == "127.0.0.1" || host == "localhost") { _plc = "127.0.0.1"; return LastError = 0; }
            _plc = null;
            Thread.Sleep(2000); // an absent PLC: the connect times out
            return LastError = ErrConnectionFailed;
        }

        public int Disconnect() { _plc = null; return 0; }

        public int DBRead(int DBNumber, int Start, int Size, byte[] Buffer)
        {
            if (!Connected) return LastError = ErrNotConnected;
            if (Start < 0 || Size < 0 || Size > Buffer.Length) return LastError = ErrAddressOutOfRange;
            lock (DataBlocks)
            {
                var db = Block(DBNumber, Start + Size);
                Array.Copy(db, Start, Buffer, 0, Size);
            }
            return LastError = 0;
        }

        public int DBWrite(int DBNumber, int Start, int Size, byte[] Buffer)
        {
            if (!Connected) return LastError = ErrNotConnected;
            if (Start < 0 || Size < 0 || Size > Buffer.Length) return LastError = ErrAddressOutOfRange;
            lock (DataBlocks)
            {
                var db = Block(DBNumber, Start + Size);
                Array.Copy(Buffer, 0, db, Start, Size);
            }
            return LastError = 0;
        }

        public string ErrorText(int Error) => Error switch
        {
            0 => "OK",
            ErrConnectionFailed => "TCP : Connection failed",
            ErrNotConnected => "CLI : Client not connected",
            ErrAddressOutOfRange => "CPU : Address out of range",
            _ => $"CLI : Unknown error (0x{Error:X4})"
        };

        private byte[] Block(int number, int minSize)
        {
            var key = (_plc, number);
            if (!DataBlocks.TryGetValue(key, out var db) || db.Length < minSize)
            {
                var bigger = new byte[Math.Max(minSize, 64)];
                db?.CopyTo(bigger, 0);
                DataBlocks[key] = db = bigger;
            }
            return db;
        }
    }

    /// <summary>Conversions between .NET values and S7 data (big-endian).</summary>
    public static class S7
    {
        public static bool GetBitAt(byte[] Buffer, int Pos, int Bit) => (Buffer[Pos] >> (Bit & 7) & 1) == 1;
        public static void SetBitAt(byte[] Buffer, int Pos, int Bit, bool Value)
        {
            if (Value) Buffer[Pos] |= (byte)(1 << (Bit & 7)); else Buffer[Pos] &= (byte)~(1 << (Bit & 7));
        }

        public static byte GetByteAt(byte[] Buffer, int Pos) => Buffer[Pos];
        public static void SetByteAt(byte[] Buffer, int Pos, byte Value) => Buffer[Pos] = Value;

        public static ushort GetWordAt(byte[] Buffer, int Pos) => (ushort)(Buffer[Pos] << 8 | Buffer[Pos + 1]);
        public static void SetWordAt(byte[] Buffer, int Pos, ushort Value) { Buffer[Pos] = (byte)(Value >> 8); Buffer[Pos + 1] = (byte)Value; }

        public static short GetIntAt(byte[] Buffer, int Pos) => (short)GetWordAt(Buffer, Pos);
        public static void SetIntAt(byte[] Buffer, int Pos, short Value) => SetWordAt(Buffer, Pos, (ushort)Value);

        public static uint GetDWordAt(byte[] Buffer, int Pos) => (uint)(Buffer[Pos] << 24 | Buffer[Pos + 1] << 16 | Buffer[Pos + 2] << 8 | Buffer[Pos + 3]);
        public static void SetDWordAt(byte[] Buffer, int Pos, uint Value)
        {
            Buffer[Pos] = (byte)(Value >> 24); Buffer[Pos + 1] = (byte)(Value >> 16); Buffer[Pos + 2] = (byte)(Value >> 8); Buffer[Pos + 3] = (byte)Value;
        }

        public static int GetDIntAt(byte[] Buffer, int Pos) => (int)GetDWordAt(Buffer, Pos);
        public static void SetDIntAt(byte[] Buffer, int Pos, int Value) => SetDWordAt(Buffer, Pos, (uint)Value);

        public static float GetRealAt(byte[] Buffer, int Pos) => BitConverter.UInt32BitsToSingle(GetDWordAt(Buffer, Pos));
        public static void SetRealAt(byte[] Buffer, int Pos, float Value) => SetDWordAt(Buffer, Pos, BitConverter.SingleToUInt32Bits(Value));

        /// <summary>S7 TIME: signed milliseconds in 32 bits.</summary>
        public static TimeSpan GetS7TimespanAt(byte[] Buffer, int Pos) => TimeSpan.FromMilliseconds(GetDIntAt(Buffer, Pos));
        public static void SetS7TimespanAt(byte[] Buffer, int Pos, TimeSpan Value) => SetDIntAt(Buffer, Pos, (int)Value.TotalMilliseconds);

        /// <summary>Writes the text's characters as bytes from Pos, as many as fit.</summary>
        public static void SetCharsAt(byte[] Buffer, int Pos, string Value)
        {
            var bytes = Encoding.ASCII.GetBytes(Value ?? "");
            Array.Copy(bytes, 0, Buffer, Pos, Math.Min(bytes.Length, Buffer.Length - Pos));
        }
    }
}
