/*
 * Adapts the WPF dispatcher to IDispatcherService so shared code can run work on the UI thread and
 * get timers without referencing WPF. Invoke runs the callback at once when already on the
 * dispatcher thread and blocks until it ran otherwise, InvokeAsync queues it, and timers wrap a
 * DispatcherTimer tied to the same dispatcher.
 */
using System.Windows;
using System.Windows.Threading;
using SiMon_Common.Interfaces.Services;

namespace PelroVan.WPF.Services;

/// <summary>
/// Runs callbacks on the WPF UI thread (the dispatcher of Application.Current, or of the thread
/// that created the service when no Application exists).
/// </summary>
public class WindowsDispatcherService : IDispatcherService
{
    /// <summary>
    /// Chosen once at construction; without an Application the constructing thread's dispatcher is
    /// used, so the service must then be created on the thread that should run the work.
    /// </summary>
    private readonly Dispatcher _Dispatcher = Application.Current?.Dispatcher ?? Dispatcher.CurrentDispatcher;

    public IDispatcherTimer? GetDispatcherTimer() => new WindowsDispatcherTimer(new DispatcherTimer(DispatcherPriority.Normal, _Dispatcher));

    public void Invoke(Action callback)
    {
        // Running directly avoids queueing work to the thread that is already executing it.
        if (_Dispatcher.CheckAccess()) callback();
        else _Dispatcher.Invoke(callback);
    }

    /// <summary>
    /// Always queues, even from the UI thread, so the callback runs after the caller continues; the
    /// Task completes once it ran.
    /// </summary>
    public Task InvokeAsync(Action callback) => _Dispatcher.InvokeAsync(callback).Task;

    private sealed class WindowsDispatcherTimer : IDispatcherTimer
    {
        private readonly DispatcherTimer _Timer;

        public WindowsDispatcherTimer(DispatcherTimer timer) => _Timer = timer;

        public bool IsEnabled => _Timer.IsEnabled;

        public TimeSpan Interval { get => _Timer.Interval; set => _Timer.Interval = value; }

        public event EventHandler? Tick
        {
            add => _Timer.Tick += value;
            remove => _Timer.Tick -= value;
        }

        public void Start() => _Timer.Start();

        public void Stop() => _Timer.Stop();
    }
}
