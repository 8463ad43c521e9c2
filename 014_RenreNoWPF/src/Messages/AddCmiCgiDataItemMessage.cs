using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows the dialog that adds a CMI CGI data configuration; the handler replies with a <see cref="AddCmiCgiDataItemMessageResult"/>.
/// </summary>
public class AddCmiCgiDataItemMessage : RequestMessage<AddCmiCgiDataItemMessageResult>, IMessage
{
}
