using SiMon_Classes;

namespace RenreNo.WPF.Interfaces;

/// <summary>
/// A view model with an activity log.
/// </summary>
public interface ICanLogActivity
{
    void AddToActivityLog(string activityMessage, MessagePriority priority = MessagePriority.Default, bool refreshView = true);
    void AddToActivityLog(clsDateString activityItem, bool refreshView = true);
    IProgress<clsDateString> GetActivityLogProgress();
}
