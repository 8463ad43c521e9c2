/*
 * Sends configuration and module requests over the shared websocket, then blocks or awaits until a
 * matching answer, a timeout or cancellation ends the wait. The two synchronous methods pair a
 * one-second timer with a ManualResetEventSlim. Whichever comes first (the answer callback, a
 * timer tick past the deadline, or cancellation) sets the event, and the flags each callback
 * leaves behind decide the returned bool. The async module methods hand sending and waiting to
 * clsDataRequest and turn its unsuccessful reasons into RequestTimeout, Cancelled or Invalid
 * results before unpacking the compressed payload. The last two interface methods send one-way
 * messages and do not wait.
 */
using System.Diagnostics;
using System.Text;
using System.Timers;
using CommunityToolkit.Mvvm.Messaging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SiMon_Classes;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Common;
using SiMon_Common.Extensions;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.ReturnValues;
using Simon_MobileAppWebsocketVBHandler;
using Invalid = SiMon_Common.ReturnValues.Invalid;



namespace RenreNo.WPF.Websocket;

/// <summary>
/// Extends the base sender with waiting variants; the init request kind and version the base class
/// uses come from the two overrides below.
/// </summary>
public class WebsocketSender : clsWebsocketSenderBase, IDevOpsWebsocketSender
{
	#region Private Properties

	/// <summary>
	/// Set by an as-cast, so it is null when the cache passed in is not a DevOpsCache.
	/// </summary>
	private readonly DevOpsCache _DevOpsCache;
	private readonly IConfigChangesTrackerService _ConfigChangesTrackerService;
	/// <summary>
	/// Used as the sole receiver ID when a module command is broadcast.
	/// </summary>
	private static readonly Guid _MagicBroadcastCommandGuid = ModuleCommandRequestForHost.BroadcastReceiver;

	#endregion Private Properties

	#region Constructors

	public WebsocketSender(clsCacheBase cache, IWebsocket socket, IConfigChangesTrackerService configChangesTrackerService, IMessenger websocketMessenger, ILogger? logger = null)
		: base(cache, socket, websocketMessenger, logger, false)
	{
		_DevOpsCache = cache as DevOpsCache;
		_ConfigChangesTrackerService = configChangesTrackerService;
	}

	#endregion Constructors


	#region Private Methods

	/// <summary>
	/// Tells the base class which message type to send as its init request.
	/// </summary>
	protected override clsCacheBase.WebsocketMessageType GetInitRequest()
	{
		return clsCacheBase.WebsocketMessageType.configrequestinitconfigcomp;
	}

	/// <summary>
	/// Version number that goes with the init request type above.
	/// </summary>
	protected override int GetInitRequestVersion()
	{
		return 2;
	}
	#endregion Private Methods


	/// <summary>
	/// Returns true only if the init answer arrived before timeout or cancellation; dataItem then
	/// holds the answer's DataItem, otherwise null. A waitingInterval of zero or less means no
	/// deadline, so only an answer or cancellation ends the wait.
	/// </summary>
	public bool SendInitRequestToUpdateConfigAndWaitForAnswer(CancellationToken token,
		out JObject dataItem,
		int waitingInterval = 30,
		IProgress<string>? progress = null)
	{
		dataItem = null;
		var mres = new ManualResetEventSlim();
		var answerReceived = false;
		var answerTimedOut = false;
		var waitingTimer = new System.Timers.Timer(1000);
		// With the default of 30, the deadline is now plus 30 seconds, and the first one-second
		// tick whose SignalTime reaches it flags the timeout.
		var timeoutDate = waitingInterval > 0 ? DateTime.Now.AddSeconds(waitingInterval) : DateTime.MaxValue;

		// Shared by both callbacks; setting the event wakes the blocked caller so it can return.
		bool TryCancel()
		{
			if (token.IsCancellationRequested) 
			{
				progress?.Report($"Operation has been cancelled");
				mres.Set();
				return true;
			}

			return false;
		}


		EventHandler<clsWebsocketRequestArgs>? handler = null;
		ElapsedEventHandler? elapsedEventHandler = null;
		clsWebsocketRequestArgs receivedArgs = null;
		try
		{
			elapsedEventHandler = (sender, args) => 
			{
				// Once the answer has arrived, later ticks are ignored so a late tick cannot also
				// mark a timeout.
				if(answerReceived) return;
				if (TryCancel()) return;

				if (args.SignalTime >= timeoutDate)
				{
					// Timeout
					answerTimedOut = true;
					progress?.Report($"Operation timed out");
					mres.Set();
				}
			};

			handler = (sender, args) =>
			{
				// An answer that arrives after the timeout is dropped, so the configuration is not
				// updated and the method still returns false.
				if (answerTimedOut) return;
				if (TryCancel()) return;
				Trace.TraceInformation($"Init request answer received, method: {args.Method}");
				receivedArgs = args;
				answerReceived = true;
				// The tracker is updated before the event is set, so the caller sees the new
				// configuration as soon as the wait returns.
				_ConfigChangesTrackerService.UpdateConfigurationData(args.OriginalRequestText);

				progress?.Report($"Current configuration data has been updated");
				mres.Set();
			};

			// Both handlers are attached before the request goes out, so a very fast answer is not
			// missed.
			waitingTimer.Elapsed += elapsedEventHandler;
			InitRequestDone += handler;
			// The returned task is not awaited; completion is detected through InitRequestDone and
			// the timer instead.
			SendInitRequestAndWaitForAnswerAsync(token, waitingInterval);
			waitingTimer.Start();
			// If the token is cancelled before the event is set, Wait throws
			// OperationCanceledException, which the catch below reports.
			mres.Wait(token);

			if (token.IsCancellationRequested && !answerTimedOut && !answerReceived)
			{
				progress?.Report($"Operation has been cancelled");
			}
			dataItem = receivedArgs?.DataItem;
		}
		catch (OperationCanceledException ex)
		{
			progress?.Report($"Operation has been cancelled");
		}
		finally
		{
			// Detaching here stops answers or ticks that come after the method returns from
			// touching its captured locals.
			waitingTimer.Stop();
			waitingTimer.Elapsed -= elapsedEventHandler;
			InitRequestDone -= handler;
		}

		return answerReceived;
	}

	/// <summary>
	/// Sends a delete-all-data command and treats the next IncreaseImportCountMessage on the
	/// messenger as its answer. Returns true only if that message arrives before the deadline and
	/// without cancellation. A callback handler stays registered in the cache under its ID for the
	/// whole call and is removed in the finally block.
	/// </summary>
	public bool SendDeleteAllDataRequestAndWaitForAnswer(CancellationToken token,
		int waitingInterval = 30,
		IProgress<string>? progress = null)
	{
		//Create a callbackhandler
		var callbackHandler = new clsCallBackHandler();
		var callbackID = callbackHandler.CallBackID;
		_Cache.CachedCallBacks.TryAdd(callbackID, callbackHandler);

		var mres = new ManualResetEventSlim();
		bool answerReceived = false;
		bool answerTimedOut = false;
		var waitingTimer = new System.Timers.Timer(1000);
		DateTime timeoutDate = waitingInterval > 0 ? DateTime.Now.AddSeconds(waitingInterval) : DateTime.MaxValue;

		// A fresh object per call is the messenger registration key, so unregistering affects only
		// this call's handler.
		object receiver = new object();

		// An answer that comes after cancellation is reported but not counted, and the event is
		// left for the timer tick or the token to end the wait. On success the handler unregisters
		// itself at once; the finally block makes sure the event is set even if unregistering
		// throws.
		void Handler(object? sender, IncreaseImportCountMessage args)
		{
			if (answerTimedOut) return;
			if (token.IsCancellationRequested)
			{
				progress?.Report($"Received answer, but operation was cancelled");
			}
			else
			{
				progress?.Report($"Received answer");
				answerReceived = true;
				try
				{
					_Messenger.Unregister<IncreaseImportCountMessage>(receiver);
				}
				finally
				{
					mres.Set();
				}

			}
		}


		// Ticks every second. Cancellation is checked before the deadline, so a cancelled token is
		// reported as a cancel rather than a timeout.
		void OnElapsedTimeEvent(object? sender, ElapsedEventArgs e)
		{
			if (answerReceived) return;
			if (token.IsCancellationRequested)
			{
				progress?.Report($"Operation has been cancelled");
				mres.Set();
			}
			else if (e.SignalTime >= timeoutDate)
			{
				// Timeout
				answerTimedOut = true;
				progress?.Report($"Operation timed out");
				mres.Set();
			}
		}

		try
		{
			waitingTimer.Elapsed += OnElapsedTimeEvent;
			// Registered before sending so an answer that arrives at once is still caught.
			_Messenger.Register<IncreaseImportCountMessage>(receiver, Handler);

			//json
			var requestType = clsCacheBase.WebsocketMessageType.configdeletealldata;
			string requestString = modEnumExtensions.GetEnumDescription(requestType);
			// The command text is the enum's description; the date and callback UID are empty
			// strings and the data key is "value".
			JObject requestObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(_Socket.GetActiveClient().WebSocketServiceID,
				requestString, //Command
				"", //MessageDate
				"",  // Request UID for callback result (not used here)
				"value",  // Data
				null, //dict param
				_Socket.GetWSBase() //Enum WSBase
				);

			_Socket.SendWebSocket(requestObject);

			waitingTimer.Start();
			mres.Wait(token);
			// Reaching here with neither flag set means the event was set by the cancellation
			// branch of the timer tick.
			if (!answerTimedOut && !answerReceived)
			{
				progress?.Report($"Operation has been cancelled");
			}

		}
		catch (OperationCanceledException ex)
		{
			progress?.Report($"Operation has been cancelled");
		}
		finally
		{
			waitingTimer.Stop();
			waitingTimer.Elapsed -= OnElapsedTimeEvent;
			// Covers the timeout and cancel paths; on success the handler has already
			// unregistered, so this repeats it.
			_Messenger.Unregister<IncreaseImportCountMessage>(receiver);
			_Cache.CachedCallBacks.TryRemove(callbackID, out var _);
		}

		return answerReceived;
	}

	/// <summary>
	/// The seconds in waitingInterval are passed as milliseconds, so 5 becomes 5000. A null answer
	/// gives Invalid, and Timeout or Cancelled map to their default results. Otherwise the payload
	/// under key "d" is decompressed into a list of ModuleConnectionData, and a null result from
	/// that step also gives Invalid.
	/// </summary>
	public async Task<ModuleInformationSummaryResult> SendServiceInformationSummaryRequestAndWaitForAnswer(CancellationToken token,
		int waitingInterval = 5,
		IProgress<ProgressArgs>? progress = null)
	{
		//Request TypeValue
		var requestType = clsCacheBase.WebsocketMessageType.moduleinfosummaryrequest;

		var dataRequest = new clsDataRequest(
			_Socket,
			requestType, 
			token,
			1,
			progress, 
			waitingInterval * 1000);

		var answer = await dataRequest.SendAndWaitForAnswerAsync();

		if (answer == null) return new SiMon_Common.ReturnValues.Invalid("Result was null");
		if (!answer.WasSuccessful) return answer.UnsuccessfulReason switch
		{
			UnsuccessfulRequestReason.Timeout => RequestTimeout.Default,
			UnsuccessfulRequestReason.Cancelled => Cancelled.Default,
			_ => new Invalid(answer.UnsuccessfulReason.ToString()),
		};

		var data = answer.AnswerItem;
		//decompress + deserialize
		var connectionData = modWebsocket.TryReadDataDecompressAndDeserialize<List<ModuleConnectionData>>(data, "d");
		if (connectionData == null) return new SiMon_Common.ReturnValues.Invalid("Result data was null");

		return connectionData.AsSuccess();
	}

	public async Task<ModuleCommandRequestResult> SendBroadcastModuleCommandRequestAndWaitForAnswer(
		string command,
		IEnumerable<HostModuleInteractionArgumentValue>? arguments,
		CancellationToken token,
		int waitingInterval = 5,
		IProgress<ProgressArgs>? progress = null)
	{
		// A broadcast is a normal module command whose only receiver is the broadcast ID.
		return await SendModuleCommandRequestAndWaitForAnswer(new []{_MagicBroadcastCommandGuid}, command, arguments, token, waitingInterval, progress);
	}

	public async Task<ModuleCommandRequestResult> SendModuleCommandRequestAndWaitForAnswer(
		IEnumerable<Guid>? receiver,
		string command,
		IEnumerable<HostModuleInteractionArgumentValue>? arguments,
		CancellationToken token,
		int waitingInterval = 5,
		IProgress<ProgressArgs>? progress = null)
	{
		//Request TypeValue
		var requestType = clsCacheBase.WebsocketMessageType.modulecommandrequest;
		var messageData = new ModuleCommandRequestForHost(){Command = command};
		// An empty receiver sequence leaves the message's Receiver list unchanged.
		if (receiver!.Any()) messageData.Receiver.AddRange(receiver);
		if (arguments != null)
		{
			messageData.Arguments.AddRange(arguments);
		}
		// The request is serialised and compressed into a single string, which is sent as the
		// request data.
		string messageDataString = modWebsocket.SerialiseAndCompress<ModuleCommandRequestForHost>(messageData);
		var dataRequest = new clsDataRequest(
			_Socket,
			requestType, 
			token,
			1,
			progress, 
			waitingInterval * 1000);

		var answer = await dataRequest.SendAndWaitForAnswerAsync(messageDataString);
		if (answer == null) return new SiMon_Common.ReturnValues.Invalid("Result was null");
		if (!answer.WasSuccessful) return answer.UnsuccessfulReason switch
		{
			UnsuccessfulRequestReason.Timeout => RequestTimeout.Default,
			UnsuccessfulRequestReason.Cancelled => Cancelled.Default,
			_ => new Invalid(answer.UnsuccessfulReason.ToString()),
		};
		// The answer's detail is only traced and reported to progress; success is returned
		// whatever that detail contains.
		AnalyseResultFromServiceCommandRequest(answer, progress);
		return default(OneOf.Types.Success);
	}

	/// <summary>
	/// Reads the "r" key of the answer as a WebsocketSendingResult. A Single result reports its
	/// Answer; any other type reports MultiRequestDetails converted to a JToken. Exceptions are
	/// logged and not rethrown, and an unreadable payload returns without reporting.
	/// </summary>
	private void AnalyseResultFromServiceCommandRequest(clsRequestResultArgs answer,
		IProgress<ProgressArgs>? progress = null)
	{
		try
		{
			var requestResult = modWebsocket.TryReadDataDecompressAndDeserialize<WebsocketSendingResult>(answer.AnswerItem, "r");
			if(requestResult == null) { return; }
			StringBuilder sbMessage = new StringBuilder();

			sbMessage.AppendLine("Received additional result information:");
			sbMessage.AppendLine(requestResult.ToString());

			Trace.TraceInformation(sbMessage.ToString());

			if (requestResult.ResultType == WebsocketSendingResultType.Single)
			{
				progress?.Report(
					ProgressArgs.JsonMessage(requestResult.Answer, "Result information"));
			}
			else
			{
				JToken resultAsJtoken = JToken.FromObject(requestResult.MultiRequestDetails);
				progress?.Report(
					ProgressArgs.JsonMessage(resultAsJtoken, "Result information"));
			}
		}
		catch (Exception exception)
		{
			_Logger!.LogError(exception);
		}
	}

	/// <summary>
	/// Asks one module for data and wraps the returned answer object in a success result. That
	/// object can be null when no result was read or reading failed.
	/// </summary>
	public async Task<ModuleDataRequestResult> SendModuleDataRequestAndWaitForAnswer(
		Guid receiver,
		string request,
		IEnumerable<HostModuleInteractionArgumentValue>? arguments,
		CancellationToken token,
		int waitingInterval = 5,
		IProgress<ProgressArgs>? progress = null)
	{
		//Request TypeValue
		var requestType = clsCacheBase.WebsocketMessageType.moduledatarequest;
		var messageData = new ModuleDataRequestForHost() { Request = request, Receiver = receiver};
		if (arguments != null)
		{
			messageData.Arguments.AddRange(arguments);
		}
		string messageDataString = modWebsocket.SerialiseAndCompress<ModuleDataRequestForHost>(messageData);
		var dataRequest = new clsDataRequest(
			_Socket,
			requestType, 
			token,
			1,
			progress, 
			waitingInterval * 1000);

		var answer = await dataRequest.SendAndWaitForAnswerAsync(messageDataString);

		if (answer == null) return new SiMon_Common.ReturnValues.Invalid("Result was null");
		if (!answer.WasSuccessful) return answer.UnsuccessfulReason switch
		{
			UnsuccessfulRequestReason.Timeout => RequestTimeout.Default,
			UnsuccessfulRequestReason.Cancelled => Cancelled.Default,
			_ => new Invalid(answer.UnsuccessfulReason.ToString()),
		};
		object result = AnalyseResultFromModuleDataRequest(answer, progress);
		return result.AsSuccess();
	}

	private object AnalyseResultFromModuleDataRequest(clsRequestResultArgs answer,
		IProgress<ProgressArgs>? progress = null)
	{
		try
		{
			var requestResult = modWebsocket.TryReadDataDecompressAndDeserialize<WebsocketSendingResult>(answer.AnswerItem, "r");
			StringBuilder sbMessage = new StringBuilder();
			bool answerAvailable = false;
			JToken answerData = null;

			// Only a result flagged ReceivedAnswer is reported as JSON; every other case reports
			// the plain "Received no result" text.
			if (requestResult != null && requestResult.ReceivedAnswer)
			{
				sbMessage.AppendLine("Received result:");
				sbMessage.AppendLine(requestResult.Answer.ToString());
				answerData = requestResult.Answer;
				answerAvailable = answerData != null;
			}
			else
			{
				sbMessage.AppendLine("Received no result");
			}

			Trace.TraceInformation(sbMessage.ToString());

			if (answerAvailable)
			{
				progress?.Report(
					ProgressArgs.JsonMessage(answerData,"Received result"));
			}
			else
			{
				progress?.Report(
					ProgressArgs.InfoMessage(sbMessage.ToString()));
			}

			// Null when the payload could not be read; otherwise the Answer, even when
			// ReceivedAnswer is false.
			return requestResult?.Answer;
		}
		catch (Exception exception)
		{
			_Logger!.LogError(exception);
			return null;
		}
	}

	/// <summary>
	/// Sends a "changedk" message with no wait. The dictionary carries the property list and the
	/// whole data configuration, each JSON-serialized, and dk.sName goes in the third argument.
	/// </summary>
	void IDevOpsWebsocketSender.SendChangeDKProperty(clsDataKonfig dk,
		List<clsDataKonfig.enumDKProperties> dksetDict)
	{
		var webSocket = _Socket;
		var data = new Dictionary<string, string>
		{
			{ "properties", JsonConvert.SerializeObject(dksetDict) },
			{ "dk", JsonConvert.SerializeObject(dk) }
		};
		var request =
			SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(webSocket.GetActiveClient().WebSocketServiceID,
				"changedk", dk.sName, "", "dksname", data, webSocket.GetWSBase());
		webSocket.SendWebSocket(request);
	}

	void IDevOpsWebsocketSender.SendSetEnvironmentVariable(string variable, string value)
	{
		var webSocket = _Socket;
		// Without a socket the call returns quietly and nothing is sent.
		if (webSocket == null) return;
		var messageType = clsCacheBase.WebsocketMessageType.system_setenvironmentvariable;
		var messagetext = modEnumExtensions.GetEnumDescription(messageType);
		clsEnvironmentVariableArgs data = new clsEnvironmentVariableArgs
		{
			Variable = variable,
			Value = value
		};
		// The variable and value are serialised and compressed into the single data string of the
		// message.
		var dataString = modWebsocket.SerialiseAndCompress(data);
		var sendObj = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(webSocket.GetActiveClient().WebSocketServiceID,
			messagetext, dataString, "", "value", null, webSocket.GetWSBase());

		webSocket.SendWebSocket(sendObj);
	}
}
