using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The global Avalonia resources or styles in the cache were changed (e.g. by a package).
/// </summary>
public class AvaloniaResourcesHaveBeenUpdatedMessage : IMessage
{
    public static AvaloniaResourcesHaveBeenUpdatedMessage Default => new();
}
