/*
 * Sends messages through an IMessenger, either once after a delay or with any exception from the
 * send or its recipients swallowed.
 */
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;

using System.Diagnostics;

using Trace = System.Diagnostics.Trace;

namespace SiMon_Common.Extensions;

public static class IMessengerExtensions
{
    public static async Task<TMessage> SendWithDelay<TMessage>(this IMessenger messenger, TMessage message, TimeSpan delay)
        where TMessage : class
    {
        // The send happens only after the delay has passed, and the message Send returns is handed
        // back so the caller can read its state.
        await Task.Delay(delay);

        return messenger.Send(message);
    }

    public static void SendAndDontCareForExceptions<TMessage>(this IMessenger messenger, TMessage message)
        where TMessage : class
    {
        try
        {
            messenger.Send(message);
        }
        catch (Exception)
        {
        }
    }
    
    
    /// <summary>
    /// Awaiting the request waits for its response, so a failing reply, or a request no recipient
    /// answered, also ends silently.
    /// </summary>
    public static async Task SendAsyncAndDontCareForExceptions<TMessage, TResult>(this IMessenger messenger,
                                                                                   TMessage message)
        where TMessage : AsyncRequestMessage<TResult>
    {
        try
        {
            // Force async context when sending
            await (AsyncRequestMessage<TResult>)messenger.Send(message);
        }
        catch (Exception)
        {
        }
    }
}
