/*
 * Shows notifications by adding them to an observable collection that a view can bind to, and
 * removes each one when it raises Hiding. Every Show* method goes through Add and differs only in
 * the NotificationType it sets and the controller type it wraps around the notification; the
 * progress and question kinds all use Information. The Receive handlers call the same methods and
 * reply to request messages with the controller, so message senders get the same handle as direct
 * callers.
 */
using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.Messaging;

namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Keeps the shown notifications: each Show* adds one and hands back its controller; a notification
/// leaves the collection when it is hidden. Notification messages sent on the messenger are shown the same way.
/// </summary>
public class NotificationManagerService : INotificationManagerService
{
    public NotificationManagerService()
    {
    }

    /// <summary>
    /// RegisterAll subscribes this instance for each message type it is a recipient of; with the
    /// parameterless constructor nothing is subscribed, so only direct calls show notifications.
    /// </summary>
    public NotificationManagerService(IMessenger messenger) => messenger.RegisterAll(this);

    public int FadeoutDuration { get; set; } = 1;

    public NotificationManagerInsertDirection InsertDirection { get; set; } = NotificationManagerInsertDirection.TopToBottom;

    public ObservableCollection<Notification> Notifications { get; } = [];

    private Notification Add(string header, string message, NotificationType type, NotificationArgs? args)
    {
        // A null args falls back to NotificationArgs.Default, so HasHeader then takes the default
        // ShowHeader.
        var notification = new Notification { Header = header, Message = message, NotificationType = type, HasHeader = (args ?? NotificationArgs.Default).ShowHeader };
        // The handler captures this notification, so hiding removes exactly this entry; nothing
        // else in this class removes entries.
        notification.Hiding += (_, _) => Notifications.Remove(notification);
        // TopToBottom appends, so the newest entry is last; any other direction inserts at index
        // 0, so the newest entry is first.
        if (InsertDirection == NotificationManagerInsertDirection.TopToBottom)
            Notifications.Add(notification);
        else
            Notifications.Insert(0, notification);
        return notification;
    }

    /// <summary>
    /// For isIndetermined false, the DeterminedProgressNotificationController comes back typed as
    /// its base, ProgressNotificationController.
    /// </summary>
    public ProgressNotificationController ShowProgress(string header, string message, bool isIndetermined, NotificationArgs? args = null)
        => isIndetermined ? ShowIndeterminedProgress(header, message, args) : ShowDeterminedProgress(header, message, args);

    public DeterminedProgressNotificationController ShowDeterminedProgress(string header, string message, NotificationArgs? args = null)
        => new(Add(header, message, NotificationType.Information, args));

    public ProgressNotificationController ShowIndeterminedProgress(string header, string message, NotificationArgs? args = null)
        => new(Add(header, message, NotificationType.Information, args));

    public QuestionNotificationController ShowConfirmCancel(string header, string message, NotificationArgs? args = null)
        => new(Add(header, message, NotificationType.Information, args));

    public QuestionNotificationController ShowYesNoCancel(string header, string message, NotificationArgs? args = null)
        => new(Add(header, message, NotificationType.Information, args));

    public void ShowInformation(string header, string message, TextNotificationArgs? args = null) => Add(header, message, NotificationType.Information, args);

    public void ShowWarning(string header, string message, TextNotificationArgs? args = null) => Add(header, message, NotificationType.Warning, args);

    public void ShowError(string header, string message, TextNotificationArgs? args = null) => Add(header, message, NotificationType.Error, args);

    public void ShowSuccess(string header, string message, TextNotificationArgs? args = null) => Add(header, message, NotificationType.Success, args);

    /// <summary>
    /// Reply stores the controller in the request so the sender reads it as the response; the
    /// toolkit's RequestMessage takes only one reply, so a second registered manager answering the
    /// same message throws.
    /// </summary>
    public void Receive(ProgressNotificationMessage message) => message.Reply(ShowProgress(message.Header, message.Message, message.IsIndetermined, message.Args));

    public void Receive(DeterminedProgressNotificationMessage message) => message.Reply(ShowDeterminedProgress(message.Header, message.Message, message.Args));

    public void Receive(IndeterminedProgressNotificationMessage message) => message.Reply(ShowIndeterminedProgress(message.Header, message.Message, message.Args));

    /// <summary>
    /// Text messages are not requests, so nothing is replied.
    /// </summary>
    public void Receive(TextNotificationMessage message) => Add(message.Header, message.Message, message.NotificationType, message.Args);

    public void Receive(ConfirmCancelNotificationMessage message) => message.Reply(ShowConfirmCancel(message.Header, message.Message, message.Args));

    public void Receive(YesNoCancelNotificationMessage message) => message.Reply(ShowYesNoCancel(message.Header, message.Message, message.Args));
}
