namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Runs work on the app's dispatcher and hands out its timers.
/// </summary>
public interface IDispatcherService
{
    IDispatcherTimer? GetDispatcherTimer();

    void Invoke(Action callback);

    Task InvokeAsync(Action callback);
}
