/*
 * Maps each logging call onto the activity log service with a matching MessagePriority, passing
 * true as the third argument every time. It holds no state apart from the injected service, so it
 * adds nothing to the message beyond the exception formatting below.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services;

/// <summary>
/// Forwards every level to the activity log; debug and trace both go out as Trace, so they
/// are not told apart there.
/// </summary>
public class ActivityLogger: IExtendedLogger
{
    private readonly IActivityLogService _ActivityLogService;
    
    public ActivityLogger(IActivityLogService activityLogService)
    {
        _ActivityLogService = activityLogService;
    }
    
    public void LogDebug(string msg)
    {
        _ActivityLogService.AddToActivityLog(msg, MessagePriority.Trace, true);
    }

    /// <summary>
    /// The exception is written with its full ToString text, which includes the type, the message,
    /// any inner exceptions and the stack trace.
    /// </summary>
    public void LogError(Exception ex)
    {
        _ActivityLogService.AddToActivityLog($"Exception: {ex}", MessagePriority.Error, true);
    }

    public void LogError(string msg)
    {
        // A null message is sent as an empty string.
        _ActivityLogService.AddToActivityLog(msg ?? "", MessagePriority.Error, true);
    }

    public void LogError(string msg, Exception ex)
    {
        _ActivityLogService.AddToActivityLog($"{msg}: {ex}", MessagePriority.Error, true);
    }

    /// <summary>
    /// Info messages go out at Default priority, because there is no separate info level.
    /// </summary>
    public void LogInfo(string msg)
    {
        _ActivityLogService.AddToActivityLog(msg, MessagePriority.Default, true);
    }

    public void LogWarning(string msg)
    {
        _ActivityLogService.AddToActivityLog(msg, MessagePriority.Warning, true);
    }

    public void LogSuccess(string msg)
    {
        _ActivityLogService.AddToActivityLog(msg, MessagePriority.Success, true);
    }

    public void LogTrace(string msg)
    {
        _ActivityLogService.AddToActivityLog(msg, MessagePriority.Trace, true);
    }
}
