/*
 * Record with an optional untyped payload that is null by default.
 */
namespace SiMon_Common.Messages;

public record NavigateBackMessage(object? Payload = null);
