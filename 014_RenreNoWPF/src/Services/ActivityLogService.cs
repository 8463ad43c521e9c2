using System.Collections.ObjectModel;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace RenreNo.WPF.Services;

/// <summary>
/// The activity log of a host connection; entries are added on the UI thread because views bind
/// to the collection.
/// </summary>
public class ActivityLogService(IDispatcherService dispatcherService) : IActivityLogService
{
    private readonly IDispatcherService _DispatcherService = dispatcherService;

    public ObservableCollection<clsDateString> ActivityLogItems { get; } = [];

    public void AddToActivityLog(string activityMessage, MessagePriority priority = MessagePriority.Default, bool refreshView = true)
    {
        AddToActivityLog(new clsDateString(activityMessage, null, priority), refreshView);
    }

    public void AddToActivityLog(clsDateString activityItem, bool refreshView = true)
    {
        _DispatcherService.Invoke(() => ActivityLogItems.Add(activityItem));
    }

    public void AddToActivityLog(string activityMessage, MessagePriority priority, DateTime? timestamp, bool refreshView = true)
    {
        AddToActivityLog(new clsDateString(activityMessage, timestamp, priority), refreshView);
    }
}
