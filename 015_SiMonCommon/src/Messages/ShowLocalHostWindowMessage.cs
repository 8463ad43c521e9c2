/*
 * Marker message with no data, so receivers react to its type alone.
 */
namespace SiMon_Common.Messages;

public record ShowLocalHostWindowMessage : Interfaces.IMessage { }
