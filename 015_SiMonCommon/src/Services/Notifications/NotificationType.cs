namespace SiMon_Common.Services.Notifications
{
    /// <summary>
    /// Specifies the type of the notification.
    /// </summary>
    public enum NotificationType
    {
        /// <summary>
        /// An information notification.
        /// </summary>
        Information = 0,

        /// <summary>
        /// A success notification.
        /// </summary>
        Success = 1,

        /// <summary>
        /// A warning notification.
        /// </summary>
        Warning = 2,

        /// <summary>
        /// An error notification.
        /// </summary>
        Error = 3
    }
}
