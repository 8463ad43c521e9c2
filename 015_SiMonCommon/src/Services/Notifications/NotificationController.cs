/*
 * Wraps one Notification and changes it through its internal members: hiding, type, message,
 * details, timestamp and header visibility. Changing the type or the message also sets the
 * timestamp to the current time unless updateTimestamp is false.
 */
namespace SiMon_Common.Services.Notifications;

public class NotificationController
{
    public Notification Notification { get; }

    public NotificationController(Notification notification)
    {
        Notification = notification;
    }

    public void HideNotification()
    {
        Notification.HideNotification();
    }

    public void StartHidingNotification()
    {
        Notification.StartHidingNotification();
    }

    public async Task StartHidingNotification(int delay)
    {
        // The wait and the StartHiding event run on a thread-pool thread, so subscribers are
        // called off the caller's thread. The returned task completes after the event has been
        // raised, and a delay of 1000 waits about one second.
        await Task.Run(async () =>
        {
            await Task.Delay(delay);
            StartHidingNotification();
        });
    }

    public void UpdateNotificationType(NotificationType notificationType, bool updateTimestamp = true)
    {
        Notification.SetNotificationType(notificationType);

        if (updateTimestamp)
            UpdateTimeStamp();
    }
    public void UpdateNotificationMessage(string message, bool updateTimestamp = true)
    {
        Notification.Message = message;

        if (updateTimestamp)
            UpdateTimeStamp();
    }

    public void SetNotificationDetails(NotificationDetails details, string detailDescription = "Details")
    {
        Notification.SetDetails(details, detailDescription);
    }

    public void UpdateTimeStamp(DateTime? timestamp = null)
    {
        timestamp ??= DateTime.Now;
        var time = timestamp.Value;

        Notification.Timestamp = time;
    }


    public void SetHeaderVisibility(bool isVisible) => Notification.HasHeader = isVisible;
}
