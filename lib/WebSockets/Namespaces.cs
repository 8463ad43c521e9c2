// Namespaces that callers import (C# `using` needs them to exist) but from which no type is used.
namespace WebSockets { internal static class NamespaceMarker { } }
namespace WebSockets.Common.Logging { internal static class NamespaceMarker { } }
namespace WebSockets.Common.WebsocketMessageHandlers { internal static class NamespaceMarker { } }
namespace WebSockets.Server.HighLevel { internal static class NamespaceMarker { } }
namespace WebSockets.Server.HighLevel.Abstracts { internal static class NamespaceMarker { } }
namespace WebSockets.Interface { internal static class NamespaceMarker { } }
namespace WebSockets.Router { internal static class NamespaceMarker { } }
namespace WebSockets.WebSocket.Server { internal static class NamespaceMarker { } }
