namespace SiMon_Common.Interfaces;

/// <summary>
/// Marker for services that only receive messenger messages; ActivateMessageHandler creates every
/// registered one so that it is listening.
/// </summary>
public interface IMessageHandler
{
}
