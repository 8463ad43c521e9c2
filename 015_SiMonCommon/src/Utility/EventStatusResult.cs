using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Utility;

/// <summary>
/// Describes the current state of an event
/// For example, have we reached the end date for a timeout
/// And what value should we return
/// </summary>
/// <param name="AcceptResult"></param>
/// <param name="Status"></param>
public record EventStatusResult(bool AcceptResult, EventTimeoutStatus Status);
