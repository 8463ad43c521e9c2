namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Controls a progress notification.
/// </summary>
public class ProgressNotificationController(Notification notification) : NotificationController(notification)
{
}

/// <summary>
/// Controls a progress notification with a known end.
/// </summary>
public class DeterminedProgressNotificationController(Notification notification) : ProgressNotificationController(notification)
{
}

/// <summary>
/// Controls a question notification.
/// </summary>
public class QuestionNotificationController(Notification notification) : NotificationController(notification)
{
}
