/*
 * Empty IMessage class whose type alone serves as the request.
 */
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages;

public class ListConnectedModulesMessage : IMessage
{
}
