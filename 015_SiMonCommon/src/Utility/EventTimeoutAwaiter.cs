/*
 * Blocks until a subscribed event delivers an accepted result, a one-shot timer elapses or a
 * cancellation token fires, and records which happened in Status. Wait subscribes the handlers,
 * starts the timer, runs the optional trigger, then waits on a ManualResetEventSlim. The event
 * handler, the timer handler and the cancellation path all go through SyncAccess, where a
 * semaphore lets the first accepted outcome win. The timer is disposed when Wait ends, so each
 * instance serves one wait.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;

namespace SiMon_Common.Utility;
public class EventTimeoutAwaiter<TEventResult>
{
    private readonly System.Timers.Timer _Timer;
    private readonly Action<EventHandler<TEventResult>> _EventHandlerSubscribeAction;
    private readonly Action<EventHandler<TEventResult>> _EventHandlerUnsubscribeAction;
    private readonly Func<TEventResult, bool> _Validator;
    private readonly Func<Task> _EventTrigger;
    private readonly ManualResetEventSlim _ResetEvent = new ManualResetEventSlim();
    private readonly SemaphoreSlim _Semaphore = new SemaphoreSlim(1, 1);
    public EventTimeoutAwaiter(
        Action<EventHandler<TEventResult>> subscribeAction,
        Action<EventHandler<TEventResult>> unsubscribeAction,
        TimeSpan waitingInterval,
        Func<TEventResult, bool>? validator = null,
        Func<Task>? eventTrigger = null)
    {
        _Timer = new System.Timers.Timer(waitingInterval) { AutoReset = false };
        _EventHandlerSubscribeAction = subscribeAction;
        _EventHandlerUnsubscribeAction = unsubscribeAction;
        // Without a validator every event is accepted; without a trigger, invoking it does
        // nothing.
        _Validator = validator ?? ((e) => true);
        _EventTrigger = eventTrigger ?? (() => Task.CompletedTask);

    }

    public EventTimeoutStatus Status { get; private set; }
    public bool HasFinished { get; private set; }
    public TEventResult? EventResult { get; private set; }

    public async Task WaitAsync(CancellationToken token)
    {
        try
        {
            // If the token is already cancelled, Task.Run never starts Wait; the
            // TaskCanceledException is caught here and Status keeps its default.
            await Task.Run(() => Wait(token), token);

        }
        catch (TaskCanceledException)
        {
            Trace.TraceInformation("Waiting has been cancelled");
        }
    }
    public void Wait(CancellationToken token)
    {
        try
        {
            SubscribeEvents();
            Status = EventTimeoutStatus.Waiting;
            _Timer.Start();

            // Runs after subscribing and starting the timer, so an event raised at once by the
            // trigger is observed and the timeout already counts.
            _EventTrigger.Invoke();

            _ResetEvent.Wait(token);
        }
        catch (OperationCanceledException)
        {
            SetCancelled();
        }
        finally
        {
            _Timer.Stop();
            _Timer.Dispose();
            UnsubscribeEvents();
        }

    }

    private void SetCancelled()
       => SyncAccess(() => new(true, EventTimeoutStatus.Cancelled));


    private void EventHandler(object? sender, TEventResult args)
    {
        SyncAccess(() =>
        {
            // A rejected event is not accepted, so waiting continues until a valid event arrives
            // or the timer elapses.
            if (!_Validator(args))
            {
                Trace.TraceInformation("Event triggered, but validator returned false");
                return new(false, EventTimeoutStatus.EventTriggered);
            }
            EventResult = args;
            return new(true, EventTimeoutStatus.EventTriggered);
        });
    }
    private void TimeoutEventHandler(object? sender, ElapsedEventArgs args)
     => SyncAccess(() => new(true, EventTimeoutStatus.Timeout));

    private void SyncAccess(Func<EventStatusResult> handler)
    {
        try
        {
            _Semaphore.Wait();
            // Once an outcome is recorded, later events, the timer or a late cancellation change
            // nothing.
            if (HasFinished)
                return;
            var result = handler();
            if (!result.AcceptResult)
                return;
            Status = result.Status;
            HasFinished = Status != EventTimeoutStatus.Unknown &&
                Status != EventTimeoutStatus.Waiting;
            _ResetEvent.Set();
        }
        finally
        {
            _Semaphore.Release();
        }
    }
    private void SubscribeEvents()
    {
        _Timer.Elapsed += TimeoutEventHandler;
        _EventHandlerSubscribeAction(EventHandler);
    }
    private void UnsubscribeEvents()
    {
        _Timer.Elapsed -= TimeoutEventHandler;
        _EventHandlerUnsubscribeAction(EventHandler);
    }
}
