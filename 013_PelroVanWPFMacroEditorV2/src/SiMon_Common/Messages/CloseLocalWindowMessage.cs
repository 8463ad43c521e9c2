namespace SiMon_Common.Messages
{
    /// <summary>
    /// Asks the window of a dialog view model to close, optionally with a result (<see cref="Payload"/>).
    /// </summary>
    public class CloseLocalWindowMessage(object? payload = null)
    {
        public object? Payload { get; } = payload;

        public bool HasPayload => Payload != null;
    }
}
