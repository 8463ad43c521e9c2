/*
 * Async request for a named XamlType; the reply holds either the chosen name and type or a
 * cancellation flag.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Messages.Async;

public class RequestXamlTypeMessageAsync : AsyncRequestMessage<RequestXamlTypeMessageResult>, IMessage
{
}

public class RequestXamlTypeMessageResult
{
    public RequestXamlTypeMessageResult(string name, XamlType resultingType)
    {
        SelectedItem                 = new NameAndXamlType(name, resultingType);
    }

    public RequestXamlTypeMessageResult(NameAndXamlType nameAndXamlType)
    {
        SelectedItem = nameAndXamlType;
    }

    private RequestXamlTypeMessageResult()
    {
    }

    /// <summary>
    /// Builds a new instance on each read, with Cancelled true and SelectedItem null.
    /// </summary>
    public static RequestXamlTypeMessageResult CancelledResult =>
        new RequestXamlTypeMessageResult()
        {
            Cancelled = true,
        };

    /// <summary>
    /// Set by both public constructors, which leave Cancelled false.
    /// </summary>
    public NameAndXamlType? SelectedItem { get; }

    public bool Cancelled { get; private set; }
}
