/*
 * Record pairing a busy flag with display text, not marked IMessage.
 */
namespace SiMon_Common.Messages;

public record BusyIndicationMessage(bool IsBusy, string Message);
