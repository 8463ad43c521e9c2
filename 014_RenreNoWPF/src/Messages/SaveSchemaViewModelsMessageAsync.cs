using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Asks every screen editor to save.
/// </summary>
public class SaveSchemaViewModelsMessageAsync : AsyncRequestMessage<bool>, IMessage
{
}
