/*
 * Adapts System.Timers.Timer to IDispatcherTimer, exposing Interval as a TimeSpan and re-raising
 * each Elapsed event as Tick with empty arguments. Tick therefore fires on a thread-pool thread,
 * not on a dispatcher thread, so handlers that touch UI state must marshal the call themselves.
 */
using System;
using System.Timers;

using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services
{
    public class DefaultDispatcherTimerWrapper : IDispatcherTimer
    {
        private readonly System.Timers.Timer _Timer;

        public DefaultDispatcherTimerWrapper()
        {
            _Timer = new System.Timers.Timer();
            _Timer.Elapsed += TimerCallback;
        }

        public bool IsEnabled => _Timer.Enabled;

        public TimeSpan Interval
        {
            get => TimeSpan.FromMilliseconds(_Timer.Interval);
            // The timer stores milliseconds; e.g. TimeSpan.FromSeconds(2) sets 2000.
            set => _Timer.Interval = value.TotalMilliseconds;
        }

        public event EventHandler? Tick;

        public void Start()
        {
            _Timer.Start();
        }

        public void Stop()
        {
            _Timer.Stop();
        }

        private void TimerCallback(object? sender, ElapsedEventArgs e)
        {
            Tick?.Invoke(this, EventArgs.Empty);
        }
    }
}
