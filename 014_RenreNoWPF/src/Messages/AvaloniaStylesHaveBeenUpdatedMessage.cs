using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The global Avalonia resources or styles in the cache were changed (e.g. by a package).
/// </summary>
public class AvaloniaStylesHaveBeenUpdatedMessage : IMessage
{
    public static AvaloniaStylesHaveBeenUpdatedMessage Default => new();
}
