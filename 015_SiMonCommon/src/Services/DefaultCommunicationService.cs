/*
 * Bundles four services (dialogs, notifications, activity log and a CommunityToolkit messenger)
 * behind one ICommunicationService object. Callers can then take a single dependency and reach
 * each service through a read-only property. The instances are kept exactly as passed to the
 * constructor and returned unchanged, and nothing is created, null-checked or wrapped here.
 */
using CommunityToolkit.Mvvm.Messaging;

using SiMon_Common.Interfaces.Services;
using SiMon_Common.Services.Notifications;

namespace SiMon_Common.Services
{
    public class DefaultCommunicationService : ICommunicationService
    {
        private readonly IBasicDialogService _DialogService;

        private readonly INotificationManagerService _NotificationManagerService;

        private readonly IActivityLogService _ActivityLogService;

        private readonly IMessenger _Messenger;

        public DefaultCommunicationService(IBasicDialogService dialogService, INotificationManagerService notificationManagerService, IActivityLogService activityLogService, IMessenger messenger)
        {
            _DialogService = dialogService;
            _NotificationManagerService = notificationManagerService;
            _ActivityLogService = activityLogService;
            _Messenger = messenger;
        }

        public IBasicDialogService Dialogs => _DialogService;

        public INotificationManagerService Notifications => _NotificationManagerService;

        public IActivityLogService ActivityLog => _ActivityLogService;

        public IMessenger Messenger => _Messenger;
    }
}
