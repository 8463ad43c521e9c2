namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Details behind a notification's detail button; the detail handler decides how to show them.
/// </summary>
public class NotificationDetails
{
}

/// <summary>
/// Options of a text notification.
/// </summary>
public class TextNotificationArgs : NotificationArgs
{
}
