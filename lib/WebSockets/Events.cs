using System;
using System.Collections.Generic;

namespace WebSockets.Events
{
    /// <summary>A received text frame (already decrypted).</summary>
    public class TextFrameEventArgs : EventArgs
    {
        public TextFrameEventArgs(string text)
        {
            Text = text;
        }

        public string Text { get; }
    }

    public class ConnectionOpenedEventArgs : EventArgs
    {
    }
}

namespace WebSockets.Common.Events
{
    /// <summary>A text frame received by the web server: Data = { the server, the JObject payload, the SimonWebSocketService to answer on }.</summary>
    public class TextEventArgs : EventArgs
    {
        public TextEventArgs(List<object> data)
        {
            Data = data;
        }

        public List<object> Data { get; }
    }
}
