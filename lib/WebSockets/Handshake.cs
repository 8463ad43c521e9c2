/*
 * Performs the HTTP upgrade that opens a websocket on a raw stream, for both ends. The client
 * sends ConnectAsync's request with a random key and checks for a 101 answer with the matching
 * accept value. The server reads the request with ReadHeadAsync, answers with AcceptAsync, which
 * adds its service id header, and reads the client type with ClientType. ReadHeadAsync,
 * ConnectAsync and AcceptAsync throw IOException when the head cannot be read or is refused.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace WebSockets.Common
{
    /// <summary>The HTTP/1.1 upgrade handshake of RFC 6455 (both sides), with the Simon headers.</summary>
    internal static class Handshake
    {
        internal const string ServiceIdHeader = "X-Simon-ServiceID";
        internal const string ClientTypeHeader = "X-Simon-ClientType";
        internal const string NetworkHeader = "X-Simon-Network";
        internal const string CrossNetworksHeader = "X-Simon-AllowedCrossNetworks";
        /// <summary>
        /// The GUID RFC 6455 appends to the client key before hashing it into Sec-WebSocket-Accept.
        /// </summary>
        private const string Magic = "258EAFA5-E914-47DA-95CA-C5AB0DC85B11";

        /// <summary>Reads a request or response head; key "" holds the first line, header names are case-insensitive.</summary>
        internal static async Task<Dictionary<string, string>> ReadHeadAsync(Stream stream, CancellationToken ct)
        {
            var bytes = new List<byte>();
            var one = new byte[1];
            // Reads one byte at a time up to the blank line (CR LF CR LF), so no byte of the first
            // frame after the head is taken from the stream the websocket reads next.
            while (bytes.Count < 4 || bytes[^1] != '\n' || bytes[^2] != '\r' || bytes[^3] != '\n' || bytes[^4] != '\r')
            {
                if (await stream.ReadAsync(one, 0, 1, ct).ConfigureAwait(false) == 0) throw new IOException("Connection closed during the websocket handshake");
                bytes.Add(one[0]);
            }
            // Lines without a colon, or starting with one, are skipped; a header name given twice
            // keeps its last value.
            var lines = Encoding.ASCII.GetString(bytes.ToArray()).Split("\r\n", StringSplitOptions.RemoveEmptyEntries);
            var head = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { [""] = lines[0] };
            for (int i = 1; i < lines.Length; i++)
            {
                int colon = lines[i].IndexOf(':');
                if (colon > 0) head[lines[i].Substring(0, colon).Trim()] = lines[i].Substring(colon + 1).Trim();
            }
            return head;
        }

        /// <summary>Client side: sends the upgrade request and returns the server's 101 answer.</summary>
        internal static async Task<Dictionary<string, string>> ConnectAsync(Stream stream, Uri uri, Dictionary<string, string> headers, CancellationToken ct)
        {
            // 16 random bytes give a 24-character Base64 key; the answer must carry AcceptKey of
            // exactly this key.
            var key = Convert.ToBase64String(RandomNumberGenerator.GetBytes(16));
            var request = new StringBuilder()
                .Append($"GET {uri.PathAndQuery} HTTP/1.1\r\nHost: {uri.Authority}\r\nUpgrade: websocket\r\nConnection: Upgrade\r\n")
                .Append($"Sec-WebSocket-Key: {key}\r\nSec-WebSocket-Version: 13\r\n");
            foreach (var h in headers) request.Append($"{h.Key}: {h.Value}\r\n");
            await WriteAsync(stream, request.Append("\r\n").ToString(), ct).ConfigureAwait(false);
            var answer = await ReadHeadAsync(stream, ct).ConfigureAwait(false);
            if (!answer[""].Contains(" 101") || !answer.TryGetValue("Sec-WebSocket-Accept", out var accept) || accept != AcceptKey(key))
                throw new IOException($"Websocket upgrade refused: {answer[""]}");
            return answer;
        }

        /// <summary>Server side: answers an upgrade request (already read) with 101 and this end's service id.</summary>
        internal static async Task AcceptAsync(Stream stream, Dictionary<string, string> request, string serviceId, CancellationToken ct)
        {
            // Without a key, or with an Upgrade other than websocket in any case, the server
            // answers 400 and throws, so its caller drops the connection.
            if (!request.TryGetValue("Sec-WebSocket-Key", out var key) || !request.TryGetValue("Upgrade", out var upgrade)
                || !upgrade.Equals("websocket", StringComparison.OrdinalIgnoreCase))
            {
                await WriteAsync(stream, "HTTP/1.1 400 Bad Request\r\nContent-Length: 0\r\nConnection: close\r\n\r\n", ct).ConfigureAwait(false);
                throw new IOException($"Not a websocket upgrade request: {request[""]}");
            }
            await WriteAsync(stream, "HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\n" +
                $"Sec-WebSocket-Accept: {AcceptKey(key)}\r\n{ServiceIdHeader}: {serviceId}\r\n\r\n", ct).ConfigureAwait(false);
        }

        /// <summary>
        /// A missing or unknown header gives SimonClient; Enum.TryParse matches names
        /// case-sensitively and also takes numbers, such as "1" for Host.
        /// </summary>
        internal static enumSimonTyp ClientType(Dictionary<string, string> request) =>
            request.TryGetValue(ClientTypeHeader, out var type) && Enum.TryParse(type, out enumSimonTyp result) ? result : enumSimonTyp.SimonClient;

        private static string AcceptKey(string key) => Convert.ToBase64String(SHA1.HashData(Encoding.ASCII.GetBytes(key + Magic)));

        private static async Task WriteAsync(Stream stream, string text, CancellationToken ct)
        {
            var bytes = Encoding.ASCII.GetBytes(text);
            await stream.WriteAsync(bytes, 0, bytes.Length, ct).ConfigureAwait(false);
            await stream.FlushAsync(ct).ConfigureAwait(false);
        }
    }
}
