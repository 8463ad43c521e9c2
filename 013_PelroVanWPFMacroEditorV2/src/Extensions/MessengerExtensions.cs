using System;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Messages;

namespace PelroVan.WPF.MacroEditorV2.Extensions;

/// <summary>
/// These are convenience helpers that wrap common editor messages in a single call.
/// </summary>
public static class MessengerExtensions
{
    /// <summary>
    /// Notifies all registered handlers that a message should be added to the Editor Activity Log.
    /// </summary>
    /// <param name="activityMessage">Activity message to send to activity log.</param>
    /// <param name="priority">Priority of this message; <see cref="MessagePriority.Default"/> by default.</param>
    /// <param name="timestamp">Optional timestamp for the message - if not provided, <see cref="DateTime.Now"/> is used.</param>
    public static void AddToActivityLog(this IMessenger messenger, string activityMessage, MessagePriority priority = MessagePriority.Default, DateTime? timestamp = null)
    {
        // A null timestamp is passed through as is, and the message type decides what time is
        // used.
        var message = new AddMessageToEditorActivityMessage(activityMessage, priority, timestamp);
        // Delivery is synchronous to every recipient registered for this message type. If there
        // are none, nothing happens.
        messenger.Send(message);
    }
}
