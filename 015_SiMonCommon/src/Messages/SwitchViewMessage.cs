/*
 * Asks for a switch to a view-model type, with an optional payload and a back-navigation flag.
 * Senders go through the extension methods, which check the type against IViewModel before
 * anything is sent. The generic overload only turns T into typeof(T) and forwards it. Deconstruct
 * lets a receiver unpack all three values in one tuple-style assignment.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.ViewModels;
using System;

namespace SiMon_Common.Messages;

public class SwitchViewMessage(Type targetType, object payload = null, bool canNavigateBack = false)
{
    public Type TargetType { get; } = targetType;
    public object Payload { get; } = payload;
    public bool CanNavigateBack { get; } = canNavigateBack;

    public void Deconstruct(out Type targetType, out object payload, out bool canNavigateBack)
    {
        targetType = TargetType;
        payload = Payload;
        canNavigateBack = CanNavigateBack;
    }
}

public static class SwitchViewMessageExtensions
{
    public static void SendSwitchContentMessage<T>(
        this IMessenger messenger,
        object payload = null,
        bool canNavigateBack = false)
    {
        var type = typeof(T);
        messenger.SendSwitchContentMessage(type,
                                           payload,
                                           canNavigateBack);
    }

    public static void SendSwitchContentMessage(
        this IMessenger messenger,
        Type type,
        object payload = null,
        bool canNavigateBack = false)
    {
        // The check runs at the sender, so typeof(string), for example, throws here and no message
        // is sent.
        if (!type.IsAssignableTo(typeof(IViewModel)))
        {
            throw new InvalidOperationException($"Can only switch to viewmodels implementing {nameof(IViewModel)}");
        }
        messenger.Send(new SwitchViewMessage(type, payload, canNavigateBack));
    }
}
