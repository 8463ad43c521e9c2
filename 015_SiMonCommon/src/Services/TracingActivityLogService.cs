/*
 * Keeps an in-memory, observable list of activity log entries. The string overloads wrap the
 * message, priority and timestamp in a clsDateString and pass it to the overload that appends it
 * to ActivityLogItems.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using System.Collections.ObjectModel;

namespace SiMon_Common.Services;

public class TracingActivityLogService : IActivityLogService
{
    /// <summary>
    /// A single collection is created once and reused, so added items are kept between calls.
    /// </summary>
    public ObservableCollection<clsDateString> ActivityLogItems { get; } = [];

    /// <summary>
    /// The entry is stamped with the local time at the moment of the call.
    /// </summary>
    public void AddToActivityLog(string activityMessage, MessagePriority priority = MessagePriority.Default, bool refreshView = true)
    {
        AddToActivityLog(new clsDateString(activityMessage, DateTime.Now, priority), refreshView);
    }

    public void AddToActivityLog(clsDateString activityItem, bool refreshView = true)
    {
        ActivityLogItems.Add(activityItem);
    }

    public void AddToActivityLog(string activityMessage, MessagePriority priority, DateTime? timestamp, bool refreshView = true) =>
        AddToActivityLog(new clsDateString(activityMessage, timestamp, priority), refreshView);
}
