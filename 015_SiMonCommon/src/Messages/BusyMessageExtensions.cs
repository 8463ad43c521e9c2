/*
 * Extension letting any IMessenger send a BusyMessage from a busy flag and optional text.
 */
using CommunityToolkit.Mvvm.Messaging;

namespace SiMon_Common.Messages;

public static class BusyMessageExtensions
{
    public static void SendBusyMessage(this IMessenger messenger, bool isBusy, string message = "")
    {
        messenger.Send(new BusyMessage(isBusy, message));
    }
}
