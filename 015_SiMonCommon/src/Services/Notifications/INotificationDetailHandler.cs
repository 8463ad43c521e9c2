namespace SiMon_Common.Services.Notifications
{
    /// <summary>
    /// Interface for handling detail buttons of notifications.
    /// </summary>
    public interface INotificationDetailHandler
    {
        /// <summary>
        /// Handles the detail click of a <see cref="Notification"/> instance.
        /// </summary>
        /// <param name="notification"></param>
        /// <param name="details"></param>
        Task HandleDetailsForNotification(Notification notification, NotificationDetails details);
    }
}
