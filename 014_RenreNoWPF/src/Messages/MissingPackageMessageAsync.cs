using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using SiMon_Common.ReturnValues;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Packages an installation depends on are missing; the user is asked what to do.
/// </summary>
public class MissingPackageMessageAsync(List<MissingDependency> missingPackages) : AsyncRequestMessage<bool>, IMessage
{
    public List<MissingDependency> MissingPackages { get; } = missingPackages;
}
