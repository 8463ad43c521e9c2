namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// Interface for a time service provider.
    /// </summary>
    public interface ITimeService
    {
        /// <summary>
        /// Returns the current time.
        /// </summary>
        /// <returns></returns>
        DateTime GetCurrentTime();
    }
}
