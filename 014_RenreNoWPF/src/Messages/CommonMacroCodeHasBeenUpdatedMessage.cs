using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The common macro code in the cache was changed (e.g. by a package); the editor replies when it has reloaded it.
/// </summary>
public class CommonMacroCodeHasBeenUpdatedMessage : AsyncRequestMessage<bool>, IMessage
{
    /// <summary>
    /// A new message each time: a request message takes one reply only.
    /// </summary>
    public static CommonMacroCodeHasBeenUpdatedMessage Default => new();
}
