using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Services.Notifications;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Dialogs, notifications, activity log and messenger behind one dependency.
/// </summary>
public interface ICommunicationService
{
    IBasicDialogService Dialogs { get; }

    INotificationManagerService Notifications { get; }

    IActivityLogService ActivityLog { get; }

    IMessenger Messenger { get; }
}
