namespace SiMon_Common.Interfaces;

/// <summary>
/// Marker for the messages sent over the messenger.
/// </summary>
public interface IMessage
{
}
