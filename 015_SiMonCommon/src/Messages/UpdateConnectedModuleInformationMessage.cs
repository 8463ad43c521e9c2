/*
 * Marker message with no members, so its type alone signals an update.
 */
namespace SiMon_Common.Messages;

public class UpdateConnectedModuleInformationMessage : Interfaces.IMessage
{
}
