// Stand-in for the Novell.Directory.Ldap package: only the members SiMon calls; written for this
// project, not the package's code. Connect opens a TCP connection only to a server on this machine
// (127.0.0.1/localhost/::1) and refuses any other host without network traffic. Bind sends an LDAPv3
// simple bind request and succeeds only if the server answers resultCode 0; otherwise it throws
// LdapException.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Novell.Directory.Ldap
{
    public class LdapException : Exception
    {
        public LdapException(string message, int resultCode) : base(message) { ResultCode = resultCode; }
        public int ResultCode { get; }
    }

    public class LdapConnection : IDisposable
    {
        private TcpClient _client;
        private int _messageId;

        public bool Connected => _client?.Connected == true;

        public void Connect(string host, int port)
        {
            bool local = host == "localhost" || (IPAddress.TryParse(host, out var ip) && IPAddress.IsLoopback(ip));
            // Unlike the Novell library, which connects to any reachable host, this stub throws
            // result code 91 for every host other than localhost or a loopback address, before any
            // socket is opened.
            if (!local) throw new LdapException($"Connect to LDAP server {host}:{port} refused: only this machine is allowed.", 91);
            _client = new TcpClient { ReceiveTimeout = 10000, SendTimeout = 10000 };
            _client.Connect(host, port);
        }

        public void Bind(string dn, string passwd)
        {
            if (!Connected) throw new LdapException("Not connected to an LDAP server.", 91);
            var bind = Tlv(0x60, Concat(Tlv(0x02, new byte[] { 3 }), Tlv(0x04, Encoding.UTF8.GetBytes(dn ?? "")), Tlv(0x80, Encoding.UTF8.GetBytes(passwd ?? ""))));
            var message = Tlv(0x30, Concat(Tlv(0x02, new[] { (byte)(_messageId = _messageId % 127 + 1) }), bind));
            var stream = _client.GetStream();
            stream.Write(message);

            var (tag, content) = ReadTlv(stream);                // LDAPMessage
            var inner = new MemoryStream(content);
            ReadTlv(inner);                                      // messageID
            var (opTag, op) = ReadTlv(inner);                    // BindResponse
            var (codeTag, code) = ReadTlv(new MemoryStream(op)); // resultCode
            if (tag != 0x30 || opTag != 0x61 || codeTag != 0x0A) throw new LdapException("Unexpected answer of the LDAP server.", 2);
            int resultCode = 0;
            foreach (var b in code) resultCode = resultCode << 8 | b;
            if (resultCode != 0) throw new LdapException(resultCode == 49 ? "Invalid Credentials" : $"LDAP bind failed, result code {resultCode}.", resultCode);
        }

        public void Disconnect() { _client?.Close(); _client = null; }
        public void Dispose() => Disconnect();

        private static byte[] Concat(params byte[][] parts)
        {
            var all = new List<byte>();
            foreach (var p in parts) all.AddRange(p);
            return all.ToArray();
        }

        private static byte[] Tlv(byte tag, byte[] value)
        {
            var head = new List<byte> { tag };
            if (value.Length < 0x80) head.Add((byte)value.Length);
            else
            {
                var len = BitConverter.GetBytes(value.Length); Array.Reverse(len);
                int skip = 0; while (len[skip] == 0) skip++;
                head.Add((byte)(0x80 | (4 - skip)));
                for (int i = skip; i < 4; i++) head.Add(len[i]);
            }
            return Concat(head.ToArray(), value);
        }

        private static (byte, byte[]) ReadTlv(Stream s)
        {
            byte tag = ReadByte(s);
            int len = ReadByte(s);
            if (len >= 0x80)
            {
                int n = len & 0x7F; len = 0;
                for (int i = 0; i < n; i++) len = len << 8 | ReadByte(s);
            }
            var value = new byte[len];
            int got = 0;
            while (got < len) { int r = s.Read(value, got, len - got); if (r == 0) throw new LdapException("LDAP server closed the connection.", 81); got += r; }
            return (tag, value);
        }

        private static byte ReadByte(Stream s)
        {
            int b = s.ReadByte();
            if (b < 0) throw new LdapException("LDAP server closed the connection.", 81);
            return (byte)b;
        }
    }
}
