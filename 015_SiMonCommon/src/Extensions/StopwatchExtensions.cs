/*
 * Stops a stopwatch, writes its elapsed milliseconds and the caller's name to Trace, and by
 * default restarts it from zero for the next step.
 */
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace SiMon_Common.Extensions;

public static class StopwatchExtensions
{
    public static Stopwatch TraceTime(this Stopwatch watch, string message, 
                                      bool restart = true, [CallerMemberName] string caller = "")
    {
        watch.Stop();
        Trace.TraceInformation($"[{caller}] ({watch.ElapsedMilliseconds,4} ms): {message}");
        if (restart) watch.Restart();
        return watch;
    }
}
