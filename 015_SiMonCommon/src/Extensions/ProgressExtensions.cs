using SiMon_Classes;

namespace SiMon_Common;

/// <summary>
/// Lets callers report plain text to an activity progress; the text is stamped with the current time.
/// </summary>
public static class ProgressExtensions
{
    public static void Report(this IProgress<clsDateString> progress, string message, MessagePriority priority = MessagePriority.Default)
        => progress.Report(new clsDateString(message, null, priority));
}
