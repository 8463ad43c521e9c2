/*
 * Collects log entries in an in-memory list guarded by a one-slot semaphore. It raises LogUpdated
 * after each addition or clear, so a viewer can follow changes without polling. Every public log
 * method funnels into Log, which builds a timestamped LoggingMessage, appends it under the lock
 * and then notifies subscribers with that single message.
 */
using System;
using Microsoft.Extensions.Logging;
using System.Collections.Generic;
using System.Threading;
using SiMon_Common.EventArguments;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;

namespace SiMon_Common.Services;

public sealed class MemoryLogger : IMemoryLogger
{
    /// <summary>
    /// An initial and maximum count of 1 makes the semaphore a mutex. It is not reentrant, so code
    /// holding it must not call another member that waits on it.
    /// </summary>
    private readonly SemaphoreSlim _Semaphore = new(1, 1);
    private readonly List<LoggingMessage> _Messages = [];

    /// <summary>
    /// Returns a copy of the list taken under the lock, so enumerating it while another thread logs
    /// is safe.
    /// </summary>
    public IEnumerable<LoggingMessage> GetLogs()
    {
        try
        {
            _Semaphore.Wait();

            return _Messages.ToArray();
        }
        finally
        {
            _Semaphore.Release();
        }
    }

    public void LogDebug(string message) => Log(message, LogLevel.Trace);

    public void LogTrace(string message) => Log(message, LogLevel.Trace);

    public void LogInfo(string message) => Log(message, LogLevel.Information);

    public void LogWarning(string message) => Log(message, LogLevel.Warning);

    public void LogSuccess(string message) => Log(message, LogLevel.Information);

    public void LogError(string message) => Log(message, LogLevel.Error);

    public void LogError(string message, Exception exception) => Log(message, LogLevel.Error, exception);

    public void LogError(Exception exception) => Log("Exception", LogLevel.Error, exception);

    public event EventHandler<MemoryLogUpdateEventArgs> LogUpdated;

    public void Clear()
    {
        try
        {
            _Semaphore.Wait();

            _Messages.Clear();
            // TrimExcess after Clear releases the list's backing array, so a large log does not
            // keep its memory once cleared.
            _Messages.TrimExcess();
        }
        finally
        {
            _Semaphore.Release();
        }

        // The event is raised after the lock is released, so a handler that calls GetLogs does not
        // block on a semaphore this thread still holds.
        RaiseEventForLogsCleared();
    }

    private void Log(string stringMessage, LogLevel level, Exception exception = null)
    {
        var message = BuildFromString(stringMessage, level, exception);
        
        AddToCollection(message);

        // Raised outside AddToCollection's lock for the same reason. Handlers run synchronously on
        // the logging thread, so a slow handler delays whoever called the log method.
        RaiseEventForAddedLogs([message]);
    }

    private void AddToCollection(LoggingMessage message)
    {
        try
        {
            _Semaphore.Wait();

            _Messages.Add(message);
        }
        finally
        {
            _Semaphore.Release();
        }
    }

    private LoggingMessage BuildFromString(string stringMessage, LogLevel level, Exception exception = null)
    {
        // Timestamps come from DateTime.Now, so they are in local time rather than UTC.
        return new LoggingMessage
        {
            Content = stringMessage,
            Exception = exception,
            LogLevel = level,
            Timestamp = DateTime.Now
        };
    }

    private void RaiseEventForAddedLogs(IEnumerable<LoggingMessage> addedLogs)
    {
        var eventArgs = new MemoryLogUpdateEventArgs
        {
            AddedLogs = addedLogs,
            UpdateBehaviour = UpdateBehaviour.LogsAdded
        };

        LogUpdated?.Invoke(this, eventArgs);
    }

    private void RaiseEventForLogsCleared()
    {
        var eventArgs = new MemoryLogUpdateEventArgs
        {
            UpdateBehaviour = UpdateBehaviour.LogsCleared
        };

        LogUpdated?.Invoke(this, eventArgs);
    }
}
