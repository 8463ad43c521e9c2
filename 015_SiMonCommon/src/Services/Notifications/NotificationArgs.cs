/*
 * Carries display options for a notification; Default and Headerless each return a new instance
 * that differs only in ShowHeader.
 */
namespace SiMon_Common.Services.Notifications;

public class NotificationArgs
{
    public static NotificationArgs Default
    {
        get => new NotificationArgs() { ShowHeader = true };
    }

    public static NotificationArgs Headerless
    {
        get => new NotificationArgs() { ShowHeader = false };
    }

    public bool ShowHeader { get; set; } = true;
}
