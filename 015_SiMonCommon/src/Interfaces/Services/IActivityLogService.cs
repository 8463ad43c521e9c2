/*
 * Keeps entries in an observable collection so bound views see new ones. The overloads accept text
 * with a priority, a prebuilt entry, or text with an explicit timestamp, each with a refreshView
 * flag.
 */
using System.Collections.ObjectModel;
using SiMon_Classes;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// The activity log shown to the user.
/// </summary>
public interface IActivityLogService
{
    ObservableCollection<clsDateString> ActivityLogItems { get; }

    void AddToActivityLog(string activityMessage, MessagePriority priority = MessagePriority.Default, bool refreshView = true);

    void AddToActivityLog(clsDateString activityItem, bool refreshView = true);

    void AddToActivityLog(string activityMessage, MessagePriority priority, DateTime? timestamp, bool refreshView = true);
}
