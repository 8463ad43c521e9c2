using CommunityToolkit.Mvvm.Messaging.Messages;

using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async;

/// <summary>
/// Handlers reply only whether they want to save; nothing is saved yet.
/// </summary>
public class TrySavingUnsavedChangesMessageAsync : AsyncRequestMessage<bool>, IMessage
{
    // Request all viewmodels to not only ask if they want to save
    // but only returning IF they want to save
}
