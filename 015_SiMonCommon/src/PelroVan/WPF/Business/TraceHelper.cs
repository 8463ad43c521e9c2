using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;

namespace PelroVan.WPF.Business;

/// <summary>
/// Helper methods to trace to the debugging window
/// </summary>
public static partial class TraceHelper
{
    [GeneratedRegex(@"On([\w]+)Changed", RegexOptions.IgnoreCase, "en-DE")]
    private static partial Regex PartialOnChangedRegex();

    private static readonly Regex _PartialOnChangedRegex = PartialOnChangedRegex();
    /// <summary>
    /// Trace a collection entries 
    /// </summary>
    public static void TraceCollection<T>(IEnumerable<T>? collectionToTrace, string? header = null, string ? separator = null)
    {
        // A null or empty collection writes nothing, not even the header.
        if (collectionToTrace == null || collectionToTrace.Any() == false) return;

        // With no separator given, each entry lands on its own line within one message.
        string actualSeparator = separator ??  Environment.NewLine;
        if (header is not null) Trace.TraceInformation(header);
        Trace.TraceInformation(string.Join(actualSeparator, collectionToTrace));
    }

    public static void TraceBoolPropertyChange(bool value, [CallerMemberName] string caller = "")
    {
        if (string.IsNullOrWhiteSpace(caller)) return;

        // Matching ignores case. For example, caller "OnIsBusyChanged" gives group 1 "IsBusy",
        // which traces "IsBusy is now True". A caller without the On…Changed pattern traces
        // nothing.
        Match match = _PartialOnChangedRegex.Match(caller);
        if (!match.Success) return;

        string partial = match.Groups[1].Value;

        Trace.TraceInformation($"{partial} is now {value}");
    }

    /// <summary>
    /// Written at warning level, with the calling member's name appended in parentheses.
    /// </summary>
    public static void TraceTodo(string message, [CallerMemberName] string caller = "") => Trace.TraceWarning($"TODO was hit: {message} ({caller})");
}
