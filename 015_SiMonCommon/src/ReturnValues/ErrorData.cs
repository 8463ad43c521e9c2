/*
 * Pairs an optional message with an optional exception for one failure.
 */
using System;

namespace SiMon_Common.ReturnValues;

public record ErrorData(string? Message,
                        Exception? Exception = null)
{
}
