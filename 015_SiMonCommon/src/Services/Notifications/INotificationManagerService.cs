using CommunityToolkit.Mvvm.Messaging;
using System.Collections.ObjectModel;

namespace SiMon_Common.Services.Notifications
{
    /// <summary>
    /// Specifies the origin and direction of growth of new notifications.
    /// </summary>
    public enum NotificationManagerInsertDirection
    {
        /// <summary>
        /// New notifications are added at the upper left corner of the screen.
        /// </summary>
        TopToBottom,

        /// <summary>
        /// New notifications are added at the lower left corner of the screen.
        /// </summary>
        BottomToTop
    }

    /// <summary>
    /// Interface for a notification manager service.
    /// </summary>
    public interface INotificationManagerService : 
        IRecipient<ProgressNotificationMessage>,
        IRecipient<DeterminedProgressNotificationMessage>,
        IRecipient<IndeterminedProgressNotificationMessage>,
        IRecipient<TextNotificationMessage>,
        IRecipient<ConfirmCancelNotificationMessage>,
        IRecipient<YesNoCancelNotificationMessage>
    {
        /// <summary>
        /// Specifies the duration for dissolving the notifications in seconds. (Default value 1 second).
        /// </summary>
        int FadeoutDuration { get; set; }

        /// <summary>
        /// Specifies the insert direction for the notifications.
        /// </summary>
        NotificationManagerInsertDirection InsertDirection { get; set; }

        /// <summary>
        /// Returns the current managed notifications.
        /// </summary>
        ObservableCollection<Notification> Notifications { get; }
      

        /// <summary>
        /// Shows a progress <see cref="Notification"/> with the given data.
        /// </summary>
        /// <param name="header"></param>
        /// <param name="message"></param>
        /// <param name="isIndetermined">Flag specifying if the progress should be <see cref="ProgressType.Indetermined"/> or <see cref="ProgressType.Determined"/>. </param>
        /// <param name="args">Optional settings for the notification.</param>
        /// <returns></returns>
        ProgressNotificationController ShowProgress(string header, string message, bool isIndetermined, NotificationArgs? args = null);

        /// <summary>
        /// Shows a determined progress notification.
        /// </summary>
        /// <param name="header"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        DeterminedProgressNotificationController ShowDeterminedProgress(string header, string message, NotificationArgs? args = null);

        /// <summary>
        /// Shows an indetermined progress notification.
        /// </summary>
        /// <param name="header"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        ProgressNotificationController ShowIndeterminedProgress(string header, string message, NotificationArgs? args = null);

        /// <summary>
        /// Shows a confirm / cancel notification.
        /// </summary>
        /// <param name="header"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        QuestionNotificationController ShowConfirmCancel(string header, string message, NotificationArgs? args = null);

        /// <summary>
        /// Shows a yes / no / cancel notification.
        /// </summary>
        /// <param name="header"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        QuestionNotificationController ShowYesNoCancel(string header, string message, NotificationArgs? args = null);

        /// <summary>
        /// Shows a information text notification.
        /// </summary>
        /// <param name="header"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        void ShowInformation(string header, string message, TextNotificationArgs? args = null);

        /// <summary>
        /// Shows a warning text notification.
        /// </summary>
        /// <param name="header"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        void ShowWarning(string header, string message, TextNotificationArgs? args = null);

        /// <summary>
        /// Shows a error text notification.
        /// </summary>
        /// <param name="header"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        void ShowError(string header, string message, TextNotificationArgs? args = null);

        /// <summary>
        /// Shows a success text notification.
        /// </summary>
        /// <param name="header"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        void ShowSuccess(string header, string message, TextNotificationArgs? args = null);
    }
}
