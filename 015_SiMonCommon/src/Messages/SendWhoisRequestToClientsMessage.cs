/*
 * Async request whose reply is a Task. Token stays CancellationToken.None, and so never cancels,
 * unless the sender sets it.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using System.Threading;
using System.Threading.Tasks;

namespace SiMon_Common.Messages;

public class SendWhoisRequestToClientsMessage : AsyncRequestMessage<Task>, Interfaces.IMessage
{
    public CancellationToken Token { get; set; } = CancellationToken.None;
    public SendWhoisRequestToClientsMessage() { }
}
