/*
 * Async request to switch to a viewmodel type, carrying an optional payload and whether navigating
 * back is allowed; the extensions below send it.
 */
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;

using SiMon_Common.ViewModels;

namespace SiMon_Common.Messages.Async;

public class SwitchViewMessageAsync : AsyncRequestMessage<bool>
{
    public SwitchViewMessageAsync(Type targetType, Object? payload = null, bool canNavigateBack = false)
    {
        TargetType      = targetType;
        Payload         = payload;
        CanNavigateBack = canNavigateBack;
    }

    public Type TargetType { get; }
    public Object? Payload { get; }

    public bool CanNavigateBack { get; }
}

public static class SwitchViewMessageAsyncExtensions
{
    /// <summary>
    /// Delegates to SwitchViewMessageExtensions with typeof(T), not to
    /// SendSwitchContentAsyncMessage below.
    /// </summary>
    public static void SendSwitchContentMessage<T>(this IMessenger messenger, Object? payload = null,
                                                    bool canNavigateBack = false) =>
        SwitchViewMessageExtensions.SendSwitchContentMessage(messenger, typeof(T), payload, canNavigateBack);

    public static void SendSwitchContentAsyncMessage(this IMessenger messenger, Type type, Object? payload = null,
                                                     bool canNavigateBack = false)
    {
        // Types not assignable to IViewModel are rejected before anything is sent.
        if (!type.IsAssignableTo(typeof(IViewModel)))
        {
            throw new InvalidOperationException("Can only switch to viewmodels implementing IViewModel");
        }

        // The returned request is discarded, so the caller does not wait for any reply.
        messenger.Send(new SwitchViewMessageAsync(type, payload, canNavigateBack));
    }
}
