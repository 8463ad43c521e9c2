/*
 * Satisfies IDispatcherService without a UI thread: Invoke runs the callback on the calling
 * thread, InvokeAsync queues it to the thread pool via Task.Run, and each GetDispatcherTimer call
 * returns a new timer wrapper.
 */
using System;
using System.Threading.Tasks;

using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services
{
    public class DefaultDispatcherService : IDispatcherService
    {
        public IDispatcherTimer? GetDispatcherTimer()
        {
            return new DefaultDispatcherTimerWrapper();
        }

        public void Invoke(Action callback)
        {
            callback.Invoke();
        }

        public async Task InvokeAsync(Action callback)
        {
            await Task.Run(callback);
        }
    }
}
