using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages.Async;

/// <summary>
/// Opens the full XAML code of a screen (includes resolved).
/// </summary>
public class OpenFullXamlCodeWindowMessageAsync(clsSchemaXAML schema) : AsyncRequestMessage<bool>, IMessage
{
    public clsSchemaXAML Schema { get; } = schema;
}
