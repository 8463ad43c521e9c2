namespace SiMon_Common.Utility
{
    /// <summary>
    /// Specifies the current status of the awaiter.
    /// </summary>
    public enum EventTimeoutStatus
    {
        /// <summary>
        /// The status is currently unknown, because no await as been triggered.
        /// </summary>
        Unknown,

        /// <summary>
        /// The awaiter is waiting for an event to trigger.
        /// </summary>
        Waiting,

        /// <summary>
        /// The given event was triggered.
        /// </summary>
        EventTriggered,

        /// <summary>
        /// No event was triggered until the timeout hit.
        /// </summary>
        Timeout,

        /// <summary>
        /// Cancellation of the await was requested, either by an optional <see cref="CancellationToken"/> or by a cancel event.
        /// </summary>
        Cancelled
    }
}
