/*
 * Decides which XnSystem identifiers take part in change tracking: an identifier is trimmed and
 * lower-cased, then looked up in a fixed set, and rejections are written to the trace log.
 */
using System;
using System.Collections.Generic;

namespace RenreNo.WPF.Services;

public class XnSystemFilter
{
    private static readonly HashSet<string> _ItemsToTrack =
    [
        "macrocode",
    ];

    public static bool Filter(string identifier)
    {
        var result = ApplyFilter(identifier);
        
        if(!result)
            System.Diagnostics.Trace.TraceInformation($"XnSystem entry with identifier '{identifier}' will not be tracked");
        
        return result;
    }


    private static bool ApplyFilter(string identifier)
    {
        if (string.IsNullOrWhiteSpace(identifier))
            return false;

        // ToLower uses the current culture; for example " MacroCode " becomes "macrocode" and is
        // tracked.
        var trimmedIdentifier = identifier.Trim().ToLower();
        return _ItemsToTrack.Contains(trimmedIdentifier);
    }
}
