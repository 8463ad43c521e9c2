/*
 * Dispatches named websocket requests from a host to handler methods that fill or update the
 * shared config cache and post notifications on two messengers. GetRequestHandler maps each
 * request name to its method. InitWebsocketSender(cache) requires _InternalWebsocketMessenger,
 * which BeforeWebsocketSenderInit creates, and hands that messenger to the WebsocketSender it
 * builds, so both this handler and the sender use the same channel. When the init request
 * completes, the cache is filled from the compressed payload and announced on the application
 * messenger.
 */
using CommunityToolkit.Mvvm.Messaging;
using Newtonsoft.Json.Linq;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Messages;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text.Json;
using WebSockets.Common;
using static RenreNo.WPF.Websocket.WebsocketSender;

namespace RenreNo.WPF.Websocket;

public class WebsocketHandler : clsWebsocketHandlerBase, IDevOpsWebsocketHandler
{
	private DevOpsCache _ConfigCache;
	private IMessenger _InternalWebsocketMessenger;
	private readonly IConfigChangesTrackerService _ConfigChangesTrackerService;
	private readonly IMessenger _ApplicationMessenger;

	private IDevOpsWebsocketSender? _sender;
	public IDevOpsWebsocketSender Sender
	{
        get
		{
			// Reading Sender before InitWebsocketSender(cache) has assigned it throws
			// ArgumentNullException.
			return _sender ?? throw new ArgumentNullException();
		}
		private set { _sender = value; }
    }

	/// <summary>
	/// Creates a new websocket handler instance
	/// </summary>
	/// <param name="cache">Debugger config cache</param>
	/// <param name="socket">Client websocket</param>
	/// <param name="logger">Logger interface</param>
	public WebsocketHandler(DevOpsCache cache, IWebsocket socket, IConfigChangesTrackerService configChangesTrackerService, IMessenger appMessenger, ILogger? logger = null)
		: base(cache, socket, appMessenger, logger, false, false, false)
	{
		_ConfigChangesTrackerService = configChangesTrackerService;
		_ApplicationMessenger = appMessenger;
		InitWebsocketSender();		
	}

	protected override void BeforeWebsocketSenderInit()
	{
		base.BeforeWebsocketSenderInit();

        // Stays null when _Cache is not a DevOpsCache, because the as cast yields null.
        _ConfigCache = _Cache as DevOpsCache;
        _InternalWebsocketMessenger = new WeakReferenceMessenger();
    }

	protected override Dictionary<string, WebsocketRequestHandler> GetRequestHandler()
	{
		return new Dictionary<string, WebsocketRequestHandler>
		{
			{ "changewebsocketversion", ChangeWebsocketVersion },
			{ "requestimagebinaries", RequestImageBinaries },
			{ "increaseimportcount", IncreaseImportCount },
			{ "configlog", ConfigLog },
            { "requestdkscomp", RequestDKsComp },
            { "realtimedk", RealTimeDK },
            { "realtimedkbase64", RealTimeDKBase64 }
        };
	}

    protected override IWebsocketSender InitWebsocketSender(clsCacheBase cache)
    {
        // Throws if BeforeWebsocketSenderInit has not yet created the internal messenger.
        var messenger = _InternalWebsocketMessenger ?? throw new ArgumentException("Messenger was null");
        // Stores the new sender in Sender and returns that same instance to the caller.
        return Sender = new WebsocketSender(cache, _Socket, _ConfigChangesTrackerService, messenger, _Logger);
    }

	protected override void OnInitRequestDone(object sender, clsWebsocketRequestArgs e)
	{
		RequestInitConfigCompressed(e);
    }

    internal void RequestDKsComp(clsWebsocketRequestArgs args)
    {
		var createdDKs = clsWebsocketHandlerBase.HandleRequestDKsCompRequestReturnCreatedDKs(args);		
        // No message is sent when the push created no DKs.
        if (createdDKs.Count == 0) return;
		// For example, DKs with ID 3 named A and ID 7 named B give "(3) A,(7) B".
		var dkNames = string.Join(",", createdDKs.Select(x => $"({x.ID}) {x.sName}"));
		var msg = new BackgroundInformationMessage($"{createdDKs.Count} dks received by host push: {dkNames}", DateTime.MinValue);
		_ApplicationMessenger?.Send(msg);
    }    

	internal void RequestInitConfigCompressed(clsWebsocketRequestArgs args)
	{
		var cache = args.Cache;
		var json = args.DataItem;
		clsCacheBase.FillCacheFromWebsocket(cache, json, _Logger);

        // Records the raw request text only after the cache has been filled from it.
        _ConfigChangesTrackerService.UpdateConfigurationData(args.OriginalRequestText);

		Trace.TraceInformation("Current configuration data has been stored");

		// System DKs and macro metadata are set only for a DevOpsCache, and before the message
		// below, so receivers see them already set.
		if(cache is DevOpsCache devOpsCache)
        {
            devOpsCache.SetSystemDKs();
            devOpsCache.SetMacroTemplateMetaData();
        }

		_ApplicationMessenger.Send(new ApplicationCacheHasBeenInitialisedMessage(cache));
    }

    internal static void RequestImageBinaries(clsWebsocketRequestArgs args)
    {
        // The payload under "bilder" is read, decompressed and deserialized into a list of
        // clsBilder.
        var bytesString = modWebsocket.TryReadDataDecompressAndDeserialize<List<clsBilder>>(args.DataItem, "bilder");

        var cache = args.Cache;
        // The result is delivered only when a callback is registered under the request's
        // CallBackID as a string; otherwise it is discarded.
        if (cache.CachedCallBacks.TryGetValue($"{args.CallBackID}", out var callBackHandler) && callBackHandler is not null)
        {
            callBackHandler.ReturnValue = bytesString;
        }
    }

    internal static void ConfigLog(clsWebsocketRequestArgs args)
    {
        var data = modWebsocket.TryReadData(args.DataItem, "d");

        // Log data is dropped when the cache is not a DevOpsCache.
        if (args.Cache is DevOpsCache cache)
        {
            cache.AddHostLogMessage(data);
        }
    }

    internal void IncreaseImportCount(clsWebsocketRequestArgs args)
    {
        if (args.Cache is DevOpsCache cache) 
        { 
            // The counter is raised and the message sent only for a DevOpsCache.
            cache.WebsocketImportCount++;

			_InternalWebsocketMessenger?.Send(new IncreaseImportCountMessage());
        }
    }
}
