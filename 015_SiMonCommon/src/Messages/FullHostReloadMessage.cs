/*
 * Empty IMessage class whose type alone serves as the signal.
 */
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages;

public class FullHostReloadMessage : IMessage
{
}
