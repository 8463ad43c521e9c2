/*
 * Progress sink that writes each timestamped report to Trace as information.
 */
using SiMon_Classes;

using System.Diagnostics;

namespace SiMon_Common.Utility;

public class TracingProgress: IProgress<clsDateString>
{
    public void Report(clsDateString value)
    {
        Trace.TraceInformation($"[{value.Timestamp}] Progress: {value.StringValue}");
    }

    /// <summary>
    /// Builds a new instance on each read.
    /// </summary>
    public static TracingProgress Default => new TracingProgress();
}
