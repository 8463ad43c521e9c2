using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows the dialog that adds a CMI CGI net configuration; the handler replies with a <see cref="AddCmiCgiNetItemMessageResult"/>.
/// </summary>
public class AddCmiCgiNetItemMessage : RequestMessage<AddCmiCgiNetItemMessageResult>, IMessage
{
}
