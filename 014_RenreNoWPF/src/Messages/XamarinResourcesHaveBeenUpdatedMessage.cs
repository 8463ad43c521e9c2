using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The global Xamarin resources or styles in the cache were changed (e.g. by a package).
/// </summary>
public class XamarinResourcesHaveBeenUpdatedMessage : IMessage
{
    public static XamarinResourcesHaveBeenUpdatedMessage Default => new();
}
