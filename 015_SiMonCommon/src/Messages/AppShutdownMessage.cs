/*
 * Data-free record whose type alone serves as the message.
 */
namespace SiMon_Common.Messages
{
    public record AppShutdownMessage;
}
