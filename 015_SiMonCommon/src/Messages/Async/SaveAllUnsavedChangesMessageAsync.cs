using CommunityToolkit.Mvvm.Messaging.Messages;

using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async;

/// <summary>
/// Handlers reply with a bool, and each handler must actually save its unsaved objects.
/// </summary>
public class SaveAllUnsavedChangesMessageAsync : AsyncRequestMessage<bool>, IMessage
{
    // Request all viewmodels to not only ask if they want to save
    // but to actually save all unsaved objects.
}
