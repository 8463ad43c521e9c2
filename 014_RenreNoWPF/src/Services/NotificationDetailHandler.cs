using SiMon_Common.Services.Notifications;
using RenreNo.WPF.Messages;

namespace RenreNo.WPF.Services;

/// <summary>
/// Shows the details of a notification as a text detail view.
/// </summary>
public class NotificationDetailHandler(IMessenger messenger) : INotificationDetailHandler
{
    private readonly IMessenger _Messenger = messenger;

    public Task HandleDetailsForNotification(Notification notification, NotificationDetails details)
    {
        _Messenger.Send(new ShowTextDetailMessage { Name = notification.Header, Content = notification.Message });
        return Task.CompletedTask;
    }
}
