/*
 * Request messages that ask a NotificationManagerService to show a notification: the sender sends
 * one on the messenger and reads the reply, the controller of the shown notification, from the
 * message. Header, message and args are fixed at construction; when args is null, the manager uses
 * NotificationArgs.Default.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;

namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Asks the notification manager to show a progress notification; the reply is its controller.
/// </summary>
public class ProgressNotificationMessage(string header, string message, bool isIndetermined, NotificationArgs? args = null)
    : RequestMessage<ProgressNotificationController>
{
    public string Header { get; } = header;
    public string Message { get; } = message;
    public bool IsIndetermined { get; } = isIndetermined;
    public NotificationArgs? Args { get; } = args;
}

/// <summary>
/// Replies with a DeterminedProgressNotificationController; use it instead of
/// ProgressNotificationMessage when the caller needs the determined controller type.
/// </summary>
public class DeterminedProgressNotificationMessage(string header, string message, NotificationArgs? args = null)
    : RequestMessage<DeterminedProgressNotificationController>
{
    public string Header { get; } = header;
    public string Message { get; } = message;
    public NotificationArgs? Args { get; } = args;
}

/// <summary>
/// Acts like ProgressNotificationMessage with isIndetermined set to true, but has no flag.
/// </summary>
public class IndeterminedProgressNotificationMessage(string header, string message, NotificationArgs? args = null)
    : RequestMessage<ProgressNotificationController>
{
    public string Header { get; } = header;
    public string Message { get; } = message;
    public NotificationArgs? Args { get; } = args;
}

/// <summary>
/// Asks the notification manager to show a text notification of the given type.
/// </summary>
public class TextNotificationMessage(string header, string message, NotificationType notificationType, TextNotificationArgs? args = null)
{
    /// <summary>
    /// This message is not a RequestMessage, so the sender gets no controller back and cannot
    /// follow the notification.
    /// </summary>
    public string Header { get; } = header;
    public string Message { get; } = message;
    public NotificationType NotificationType { get; } = notificationType;
    public TextNotificationArgs? Args { get; } = args;
}

/// <summary>
/// The confirm/cancel and yes/no/cancel messages both reply with a QuestionNotificationController;
/// the manager shows both as Information.
/// </summary>
public class ConfirmCancelNotificationMessage(string header, string message, NotificationArgs? args = null)
    : RequestMessage<QuestionNotificationController>
{
    public string Header { get; } = header;
    public string Message { get; } = message;
    public NotificationArgs? Args { get; } = args;
}

public class YesNoCancelNotificationMessage(string header, string message, NotificationArgs? args = null)
    : RequestMessage<QuestionNotificationController>
{
    public string Header { get; } = header;
    public string Message { get; } = message;
    public NotificationArgs? Args { get; } = args;
}
