namespace SiMon_Common.Utility
{
    /// <summary>
    /// Optional speed mode for usage of <see cref="AutomationHelper"/>.
    /// </summary>
    public enum HumanTypingSpeed
    {
        /// <summary>
        /// Slower than 'Normal' mode.
        /// </summary>
        Slow,

        /// <summary>
        /// Matching human typing speeds (default mode). 
        /// </summary>
        Medium,

        /// <summary>
        /// Faster than 'Normal' mode.
        /// </summary>
        Fast,

        /// <summary>
        /// Very fast typing mode.
        /// </summary>
        ExtraFast,

        /// <summary>
        /// Instant typing speeds with no perceivable delay.
        /// </summary>
        AlmostInstant,

        /// <summary>
        /// Hyper speed mode. (will break fastest typewriters)
        /// </summary>
        HyperDriveSpeed
    }
}
