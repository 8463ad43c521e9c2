/*
 * Keeps the host's modules in HostModules and raises HostModulesChanged with the new list;
 * UpdateHostModuleInfo refreshes that list. The wait on each call is given in seconds and defaults
 * to 5.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// The host's modules, their commands and requests.
/// </summary>
public interface IHostModuleManager
{
    List<HostModuleData> HostModules { get; }
    event EventHandler<List<HostModuleData>> HostModulesChanged;
    Task<bool> UpdateHostModuleInfo(CancellationToken token, int waitingIntervalInSeconds = 5, IProgress<ProgressArgs> progress = null);
    /// <summary>
    /// A request returns the module's answer as a plain object, which the caller must cast;
    /// commands return only whether they succeeded.
    /// </summary>
    Task<object> ExecuteModuleRequest(Guid moduleId, string request, IEnumerable<HostModuleInteractionArgumentValue> arguments, CancellationToken token, int waitingIntervalInSeconds = 5, IProgress<ProgressArgs> progress = null);
    Task<bool> ExecuteModuleCommand(Guid moduleId, string command, IEnumerable<HostModuleInteractionArgumentValue> arguments, CancellationToken token, int waitingIntervalInSeconds = 5, IProgress<ProgressArgs> progress = null);
    /// <summary>
    /// Sends one command to several modules at once, compared with the single-module overload
    /// above.
    /// </summary>
    Task<bool> ExecuteModuleCommand(IEnumerable<Guid> moduleIds, string command, IEnumerable<HostModuleInteractionArgumentValue> arguments, CancellationToken token, int waitingIntervalInSeconds = 5, IProgress<ProgressArgs> progress = null);
    /// <summary>
    /// Sends the command to the host without naming any receiving module.
    /// </summary>
    Task<bool> ExecuteBroadcastModuleCommand(string command, IEnumerable<HostModuleInteractionArgumentValue> arguments, CancellationToken token, int waitingIntervalInSeconds = 5, IProgress<ProgressArgs> progress = null);
}
