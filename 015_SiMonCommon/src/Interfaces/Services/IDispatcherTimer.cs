/*
 * A timer that can be started and stopped and raises Tick at a settable Interval.
 */
namespace SiMon_Common.Interfaces.Services;

public interface IDispatcherTimer
{
    bool IsEnabled { get; }

    TimeSpan Interval { get; set; }

    event EventHandler? Tick;

    void Start();

    void Stop();
}
