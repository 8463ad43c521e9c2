/*
 * Adds requests to the host beside those of IWebsocketSender. The config-fetch and delete-all
 * requests block until an answer comes and return true or false, with a default wait of 30. The
 * module requests are awaitable and return result objects, with a default wait of 5. Every waiting
 * call takes a cancellation token and an optional progress reporter; the last two methods only
 * send.
 */
using Newtonsoft.Json.Linq;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using RenreNo.WPF.ReturnValues;

namespace RenreNo.WPF.Interfaces;

/// <summary>
/// The requests the configuration tool sends to the host, beside those of IWebsocketSender.
/// </summary>
public interface IDevOpsWebsocketSender : IWebsocketSender
{
    /// <summary>
    /// On true, dataItem holds the host's answer; App passes the wait as a number of seconds and
    /// discards the answer.
    /// </summary>
    bool SendInitRequestToUpdateConfigAndWaitForAnswer(CancellationToken token, out JObject dataItem, int waitingInterval = 30, IProgress<string>? progress = null);
    bool SendDeleteAllDataRequestAndWaitForAnswer(CancellationToken token, int waitingInterval = 30, IProgress<string>? progress = null);
    Task<ModuleInformationSummaryResult> SendServiceInformationSummaryRequestAndWaitForAnswer(CancellationToken token, int waitingInterval = 5, IProgress<ProgressArgs>? progress = null);
    /// <summary>
    /// Addresses no receivers, unlike the next method, which sends the command to the given module
    /// ids.
    /// </summary>
    Task<ModuleCommandRequestResult> SendBroadcastModuleCommandRequestAndWaitForAnswer(string command, IEnumerable<HostModuleInteractionArgumentValue>? arguments, CancellationToken token, int waitingInterval = 5, IProgress<ProgressArgs>? progress = null);
    Task<ModuleCommandRequestResult> SendModuleCommandRequestAndWaitForAnswer(IEnumerable<Guid>? receiver, string command, IEnumerable<HostModuleInteractionArgumentValue>? arguments, CancellationToken token, int waitingInterval = 5, IProgress<ProgressArgs>? progress = null);
    Task<ModuleDataRequestResult> SendModuleDataRequestAndWaitForAnswer(Guid receiver, string request, IEnumerable<HostModuleInteractionArgumentValue>? arguments, CancellationToken token, int waitingInterval = 5, IProgress<ProgressArgs>? progress = null);
    /// <summary>
    /// Sends only the properties of the data point that are listed.
    /// </summary>
    void SendChangeDKProperty(clsDataKonfig dk, List<clsDataKonfig.enumDKProperties> dksetDict);
    void SendSetEnvironmentVariable(string variable, string value);
}
