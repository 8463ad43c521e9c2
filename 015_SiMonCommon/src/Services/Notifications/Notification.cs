/*
 * Holds the observable state of one notification and raises events that let its owner hide it or
 * open its details. The command methods and HideNotification only raise StartHiding, Hiding or
 * DetailsRequest, so a call changes nothing unless something has subscribed to act on the event.
 * SetDetails fills HasDetails, Details and DetailDescription together. NotificationAndDetails
 * pairs a notification with its details.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;

namespace SiMon_Common.Services.Notifications;

public record NotificationAndDetails(Notification Notification, NotificationDetails Details);

public partial class Notification : ObservableObject
{
    public event EventHandler<EventArgs>? StartHiding;
    public event EventHandler<EventArgs>? Hiding;
    public event EventHandler<EventArgs>? DetailsRequest;


    [ObservableProperty]
    private bool _HidingHasStarted = false;

    [ObservableProperty]
    private bool _IsHidden = false;

    [ObservableProperty]
    private bool _CanBeHiddenBySelecting = true;

    [ObservableProperty]
    private bool _HasHeader = true;

    [ObservableProperty]
    private string _Header = string.Empty;

    [ObservableProperty]
    private string _Message = string.Empty;

    [ObservableProperty]
    private DateTime _Timestamp = DateTime.Now;

    [ObservableProperty]
    private NotificationType _NotificationType = NotificationType.Information;

    [ObservableProperty]
    private bool _HasDetails = false;

    [ObservableProperty]
    private string _DetailDescription = "Details";

    [ObservableProperty]
    private NotificationDetails? _Details = null;

    [RelayCommand]
    protected internal void StartHidingNotification()
    {
        StartHiding?.Invoke(this, EventArgs.Empty);
    }

    [RelayCommand]
    protected internal void ShowDetails()
    {
        // ShowDetails does nothing until HasDetails is true, as SetDetails makes it, so
        // DetailsRequest is only raised for a notification marked as having details.
        if(!HasDetails) return;

        DetailsRequest?.Invoke(this, EventArgs.Empty);
    }

    protected internal void HideNotification()
    {
        Hiding?.Invoke(this, EventArgs.Empty);
    }

    protected internal void SetNotificationType(NotificationType notificationType)
    {
        NotificationType = notificationType;
    }

    protected internal void SetDetails(NotificationDetails details, string detailDescription = "Details")
    {
        HasDetails = true;
        Details = details;
        DetailDescription = detailDescription;
    }
}
