using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The global WPF resources or styles in the cache were changed (e.g. by a package).
/// </summary>
public class XamlResourcesHaveBeenUpdatedMessage : IMessage
{
    public static XamlResourcesHaveBeenUpdatedMessage Default => new();
}
