/*
 * Field-less marker struct; Default returns a static field that is never assigned, so it holds the
 * zero value, and all instances are indistinguishable.
 */
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using JetBrains.Annotations;

namespace SiMon_Common.ReturnValues;

[StructLayout(LayoutKind.Auto)]
[PublicAPI]
[SuppressMessage("Performance", "CA1815:Override equals and operator equals on value types", Justification = "Not required.")]
public readonly struct RequestTimeout
{
    public static RequestTimeout Default => _default;
    private static readonly RequestTimeout _default;
}
