/*
 * Keeps a local list of host modules fetched through the websocket sender and forwards commands
 * and requests to those modules. UpdateHostModuleInfo asks for a service summary and, on success,
 * rebuilds the list under a semaphore: it detaches handlers from the old entries, converts the
 * answer, attaches handlers to the new entries, and then announces the list through a messenger
 * message and the HostModulesChanged event. Events raised by an entry become execution items, each
 * with its own cancellation source, progress tracker and deferred send task, and are published as
 * messages. A one-second dispatcher timer refreshes each entry's elapsed times under the same
 * semaphore until CleanUp stops it. A timeout, cancellation or invalid answer is logged and
 * reported to progress, and the caller gets false or null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Threading;
using CommunityToolkit.Mvvm.Messaging;
using Newtonsoft.Json.Linq;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Utility;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Messages.Async;
using RenreNo.WPF.Models;
using RenreNo.WPF.ReturnValues;

namespace RenreNo.WPF.Services;

public class HostModuleManager : IHostModuleManager, ICleanUp
{
	/// <summary>
	/// A count of one makes this a mutual-exclusion lock: the timer tick and the list rebuild both
	/// take it, so a tick never iterates the list while it is being cleared and refilled.
	/// </summary>
	private readonly SemaphoreSlim _HostModuleSemaphore = new(1, 1);
	private readonly IDevOpsWebsocketSender _WebsocketSender;
	private readonly IMessenger _Messenger;
	private readonly ILogger _Logger;

	private readonly DispatcherTimer _DispatcherTimer;

	/// <summary>
	/// Callers share one list instance that is cleared and refilled in place, so the messages and
	/// events below hand out a live reference rather than a snapshot.
	/// </summary>
	public List<HostModuleData> HostModules { get; } = new();

	public HostModuleManager(IDevOpsWebsocketSender websocketSender, IMessenger messenger, ILogger logger)
	{
		_WebsocketSender = websocketSender;
		_Messenger = messenger;
		_Logger = logger;
		
		// The timer starts ticking in the constructor and keeps running until CleanUp is called.
		_DispatcherTimer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(1) };
		_DispatcherTimer.Tick += DispatcherTimer_Tick;
		_DispatcherTimer.Start();
	}

    /// <summary>
    /// Every span is measured against the same reference time, so all entries agree within one
    /// tick. For example, TimestampAdded 10:00:00 and a reference time of 10:00:05 give
    /// TimespanAdded 00:00:05. The results are meaningful only if the stored timestamps are in UTC.
    /// </summary>
    private void DispatcherTimer_Tick(object sender, EventArgs e)
    {
	    try
	    {
		    _HostModuleSemaphore.Wait();
		    var refDate = DateTime.UtcNow;
		    foreach (var hostModuleData in HostModules)
		    {
			    hostModuleData.TimespanAdded = refDate - hostModuleData.TimestampAdded;
			    hostModuleData.TimespanRunning = refDate - hostModuleData.TimestampRunning;
			    hostModuleData.TimespanLastSignal = refDate - hostModuleData.TimestampLastSignal;
			    hostModuleData.TimespanUpdate = refDate - hostModuleData.TimestampUpdate;
		    }
	    }
	    finally
	    {
		    _HostModuleSemaphore.Release();
	    }
    }

    public event EventHandler<List<HostModuleData>> HostModulesChanged;

    /// <summary>
    /// Returns false when the summary request fails. In that case the existing list is left
    /// untouched and no notification is sent.
    /// </summary>
    public async Task<bool> UpdateHostModuleInfo(CancellationToken token, int waitingIntervalInSeconds = 5,
		IProgress<Simon_MobileAppWebsocketVBHandler.ProgressArgs> progress = null)
	{
		var result =
			await _WebsocketSender.SendServiceInformationSummaryRequestAndWaitForAnswer(token, waitingIntervalInSeconds, progress);

		// The first OneOf case carries the module list. The remaining case holds the timeout,
		// cancelled or invalid outcome that HandleFailedHostModuleRequest reports.
		if (!result.TryPickT0(out Success<List<ModuleConnectionData>> successObject,
			    out var failure))
		{
			HandleFailedHostModuleRequest(failure);
			return false;
		}

		var moduleInformation = successObject.Value;
		
		try
		{
			await _HostModuleSemaphore.WaitAsync();
			// Handlers must come off the old entries before Clear. Otherwise discarded entries
			// could still start commands and requests through this manager.
			RemoveEventHandler(HostModules);

			HostModules.Clear();
			// TransformServiceData is lazy, so the conversion actually runs inside AddRange while
			// the lock is held.
			var serviceData = TransformServiceData(moduleInformation);
			HostModules.AddRange(serviceData);
			AddEventHandler(HostModules);
		}
		finally
		{
			_HostModuleSemaphore.Release();
		}

		// Notification happens after the lock is released, with the same list instance that the
		// timer keeps updating.
		_Messenger.Send(new HostModuleUpdatedMessage(HostModules));
		HostModulesChanged?.Invoke(this, HostModules);
		return true;
	}

	/// <summary>
	/// Returns the answer payload, or null when the request timed out, was cancelled or came back
	/// invalid.
	/// </summary>
	public async Task<object> ExecuteModuleRequest(Guid moduleId, string request,
		IEnumerable<HostModuleInteractionArgumentValue> arguments, CancellationToken token,
		int waitingIntervalInSeconds = 5, IProgress<Simon_MobileAppWebsocketVBHandler.ProgressArgs> progress = null)
	{
		TryReportArguments(arguments, progress);
		
		var result = await _WebsocketSender.SendModuleDataRequestAndWaitForAnswer(moduleId, request, arguments, token,
			waitingIntervalInSeconds, progress);

		if (!result.TryPickT0(out Success<object> success,
			    out var failure))
		{
			HandleFailedHostModuleRequest(failure, progress);
			return null;
		}

		return success.Value;
	}

	public async Task<bool> ExecuteModuleCommand(Guid moduleId, string command,
		IEnumerable<HostModuleInteractionArgumentValue> arguments, CancellationToken token,
		int waitingIntervalInSeconds = 5, IProgress<Simon_MobileAppWebsocketVBHandler.ProgressArgs> progress = null)
	{
		// Wraps the single id in a one-element list so the same multi-receiver send is used.
		var receiver = new List<Guid> { moduleId };

		TryReportArguments(arguments, progress);
		
		var result = await _WebsocketSender.SendModuleCommandRequestAndWaitForAnswer(receiver, command,
			arguments,
			token,
			waitingIntervalInSeconds, progress);

		if (!result.TryPickT0(out _, out var failure))
		{
			HandleFailedHostModuleRequest(failure, progress);
			return false;
		}

		return true;
	}

	public async Task<bool> ExecuteModuleCommand(IEnumerable<Guid> moduleIds, string command,
		IEnumerable<HostModuleInteractionArgumentValue> arguments, CancellationToken token,
		int waitingIntervalInSeconds = 5, IProgress<Simon_MobileAppWebsocketVBHandler.ProgressArgs> progress = null)
	{
		TryReportArguments(arguments, progress);
		
		var result = await _WebsocketSender.SendModuleCommandRequestAndWaitForAnswer(moduleIds, command,
			arguments,
			token,
			waitingIntervalInSeconds, progress);
		
		if (!result.TryPickT0(out _, out var failure))
		{
			HandleFailedHostModuleRequest(failure, progress);
			return false;
		}

		return true;
	}
	
	/// <summary>
	/// Sends without a receiver list, so which modules get the command is decided by the sender.
	/// </summary>
	public async Task<bool> ExecuteBroadcastModuleCommand(string command,
		IEnumerable<HostModuleInteractionArgumentValue> arguments, CancellationToken token,
		int waitingIntervalInSeconds = 5, IProgress<Simon_MobileAppWebsocketVBHandler.ProgressArgs> progress = null)
	{
		TryReportArguments(arguments, progress);

		var result = await _WebsocketSender.SendBroadcastModuleCommandRequestAndWaitForAnswer(command, arguments,
			token,
			waitingIntervalInSeconds, progress);
		
		if (!result.TryPickT0(out _, out var failure))
		{
			HandleFailedHostModuleRequest(failure, progress);
			return false;
		}

		return true;
	}

	/// <summary>
	/// Reports only when both arguments and progress are given. An empty sequence yields an info
	/// line. Otherwise the arguments are converted to a JToken and reported as JSON, and nothing is
	/// reported if the conversion returns null.
	/// </summary>
	private static void TryReportArguments(IEnumerable<HostModuleInteractionArgumentValue> arguments, IProgress<Simon_MobileAppWebsocketVBHandler.ProgressArgs> progress)
	{
		if (arguments == null) return;
		if (progress == null) return;

		Simon_MobileAppWebsocketVBHandler.ProgressArgs message = null;
		if (arguments == null || !arguments.Any())
		{
			message = Simon_MobileAppWebsocketVBHandler.ProgressArgs.InfoMessage("No arguments are being sent for request");
		}
		else {
			var argumentsToken = JTokenConverter.ConvertToJToken(arguments);
			if (argumentsToken == null)
				return;
			message = Simon_MobileAppWebsocketVBHandler.ProgressArgs.JsonMessage(argumentsToken, "Arguments being sent for request:");
		}

		if (message != null)
			progress.Report(message);
	}

	private void AddEventHandler(IEnumerable<HostModuleData> hostServices)
	{
		foreach (var hostService in hostServices)
		{
			AddEventHandler(hostService);
		}
	}

	/// <summary>
	/// Each of the three subscriptions must be matched by the removal below, or a rebuilt list
	/// would leave entries wired to this manager.
	/// </summary>
	private void AddEventHandler(HostModuleData hostService)
	{
		hostService.CommandExecutionRequested += CommandExecutionHandler;
		hostService.RequestExecutionRequested += RequestExecutionHandler;
		hostService.FilterUpdateRequested += RequestFilterUpdateHandler;
	}
	
	private void RemoveEventHandler(IEnumerable<HostModuleData> hostServices)
	{
		foreach (var hostService in hostServices)
		{
			RemoveEventHandler(hostService);
		}
	}

	private void RemoveEventHandler(HostModuleData hostService)
	{
		hostService.CommandExecutionRequested -= CommandExecutionHandler;
		hostService.RequestExecutionRequested -= RequestExecutionHandler;
		hostService.FilterUpdateRequested -= RequestFilterUpdateHandler;
	}

	private async Task CommandExecutionHandler(object sender, HostModuleCommandExecutionRequestedEventArgs e)
	{
		// Events from senders that are not HostModuleData are ignored.
		if (sender is not HostModuleData hostService)
			return;

		var command = e.Interaction;
		var arguments = e.Arguments;

		// A single module is put in a list so the command goes through the multi-receiver path.
		await BeginExecutingModuleCommand([hostService], command, arguments);
	}

	private async Task RequestExecutionHandler(object sender, HostModuleRequestExecutionRequestedEventArgs e)
	{
		if (sender is not HostModuleData hostService)
			return;

		var request = e.Interaction;
		var arguments = e.Arguments;
		await BeginExecutingModuleRequest(hostService, request, arguments);
	}
	
	private void RequestFilterUpdateHandler(object sender, string e)
	{
		// Filter changes are not handled here. The string is only forwarded as a message.
		_Messenger.Send(new ModuleInteractionFilterUpdateMessage(e));
	}

	/// <summary>
	/// Nothing is sent here: the send is stored as a factory on the execution item, and whoever
	/// receives the published message runs it. The item holds the token source, so cancelling
	/// through the item cancels the token the factory captured.
	/// </summary>
	private async Task BeginExecutingModuleCommand(List<HostModuleData> receiver, string command,
		IEnumerable<HostModuleInteractionArgumentValue> arguments)
	{
		var executionItem = new HostModuleCommandExecution(receiver, command, arguments);

		var tokenSource = new CancellationTokenSource();
		executionItem.EnableCancel(tokenSource);
		var token = tokenSource.Token;

		var progress = executionItem.GetProgressTracker();

		// The Select is lazy and is evaluated only when the stored factory runs.
		var receiverIds = receiver.Select(x => x.ModuleGuid);
		executionItem.SetCommandTask(() =>
			ExecuteModuleCommand(receiverIds, command, arguments, token, progress: progress));

		var message = new NewModuleCommandExecutionMessage(executionItem);
		try
		{
			await _Messenger.Send(message);
		}
		catch (Exception ex)
		{
			// Failures while publishing are logged instead of thrown back into the entry's event
			// invocation.
			_Logger.LogError(ex);
		}
	}
	
	private async Task BeginExecutingModuleRequest(HostModuleData receiver, string command,
		IEnumerable<HostModuleInteractionArgumentValue> arguments)
	{
		var executionItem = new HostModuleRequestExecution(receiver, command, arguments);

		var tokenSource = new CancellationTokenSource();
		executionItem.EnableCancel(tokenSource);
		var token = tokenSource.Token;

		var progress = executionItem.GetProgressTracker();
		
		var receiverIds = receiver.ModuleGuid;
		executionItem.SetRequestTask(() =>
			ExecuteModuleRequest(receiverIds, command, arguments, token, waitingIntervalInSeconds: 10, progress: progress));

		var message = new NewModuleRequestExecutionMessage(executionItem);
		try
		{
			await _Messenger.Send(message);
		}
		catch (Exception ex)
		{
			_Logger.LogError(ex);
		}
	}

	/// <summary>
	/// Lazy conversion that yields one HostModuleData per connection, with its commands and
	/// requests attached. TimestampUpdate is not copied from the connection.
	/// </summary>
	private static IEnumerable<HostModuleData> TransformServiceData(
		IEnumerable<ModuleConnectionData> serviceConnections)
	{
		foreach (var serviceConnection in serviceConnections)
		{
			var serviceData = new HostModuleData
			{
				ModuleGuid = serviceConnection.ModuleGuid,
				ModuleName = serviceConnection.ModuleName,
				TimestampAdded = serviceConnection.TimestampAdded,
				TimestampRunning = serviceConnection.TimestampRunning,
				TimestampLastSignal = serviceConnection.TimestampLastSignal
			};

			var commands = TransformCommandData(serviceConnection.Commands);
			serviceData.AddCommands(commands);

			var requests = TransformRequestData(serviceConnection.Requests);
			serviceData.AddRequests(requests);

			yield return serviceData;
		}
	}

	private static IEnumerable<HostModuleCommandData> TransformCommandData(
		IEnumerable<HostModuleCommand> serviceCommands)
	{
		foreach (var serviceCommand in serviceCommands)
		{
			var commandData = new HostModuleCommandData()
			{
				Name = serviceCommand.Command,
				Description = serviceCommand.Description
			};

			var arguments = serviceCommand.Arguments.TransformInteractionArguments();
			commandData.SetArguments(arguments);

			yield return commandData;
		}
	}

	private static IEnumerable<HostModuleRequestData> TransformRequestData(
		IEnumerable<HostModuleRequest> serviceRequests)
	{
		foreach (var serviceRequest in serviceRequests)
		{
			var requestData = new HostModuleRequestData()
			{
				Name = serviceRequest.Request,
				Description = serviceRequest.Description
			};

			var arguments = serviceRequest.Arguments.TransformInteractionArguments();
			requestData.SetArguments(arguments);

			yield return requestData;
		}
	}

	private void HandleFailedHostModuleRequest(OneOf.OneOf<RequestTimeout, Cancelled, Invalid> failure, IProgress<Simon_MobileAppWebsocketVBHandler.ProgressArgs> progress = null)
	{
		// All three outcomes are logged at info level and the same text goes to progress when one
		// is given. Only the invalid case adds its Reason.
		failure.Switch(
			timeout =>
			{
				var message = $"Request timed out";
				_Logger.LogInfo(message);
				progress?.Report(Simon_MobileAppWebsocketVBHandler.ProgressArgs.InfoMessage(message));
			},
			cancelled =>
			{
				var message = $"Request was cancelled";
				_Logger.LogInfo(message);
				progress?.Report(Simon_MobileAppWebsocketVBHandler.ProgressArgs.InfoMessage(message));
			},
			invalid =>
			{
				var message = $"Invalid result: {invalid.Reason}";
				_Logger.LogInfo(message);
				progress?.Report(Simon_MobileAppWebsocketVBHandler.ProgressArgs.InfoMessage(message));
			});
	}

	public void CleanUp()
	{
		// Only the timer is stopped. The list and the entries' handlers stay as they are.
		_DispatcherTimer.Stop();
	}
}
