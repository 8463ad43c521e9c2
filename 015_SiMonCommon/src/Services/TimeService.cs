/*
 * Implements ITimeService by returning the current local time.
 */
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services;

public class TimeService : ITimeService
{
    public DateTime GetCurrentTime()
    {
        return DateTime.Now;
    }
}
