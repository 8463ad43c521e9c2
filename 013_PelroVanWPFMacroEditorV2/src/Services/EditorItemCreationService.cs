/*
 * Builds the workspace items the editor places on a page: datakonfig items, text annotations and
 * macro items. Before a macro item is made, the template's maximum instance count is checked. That
 * check sends a request message and reads the reply once Send returns. If the limit is reached, a
 * dialog asks the user and may open a flyout that lists the counts per page. The messenger is set
 * as the control messenger of every item built here.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Messages.Async;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using Simon_MobileAppWebsocketVBHandler;
using Trace = System.Diagnostics.Trace;

namespace PelroVan.WPF.MacroEditorV2.Services;

public class EditorItemCreationService : IEditorItemCreationService
{
    private readonly clsCacheBase _Cache;
    private readonly IMacroEditorDialogService _MacroEditorDialogService;
    private readonly IEditorMacroSNameGenerator _SNameGenerator;
    private readonly IWebsocket _Websocket;
    private readonly IMessenger _Messenger;
    private readonly ILogger _Logger;

    public EditorItemCreationService(clsCacheBase cache, IMacroEditorDialogService macroEditorDialogService, IEditorMacroSNameGenerator sNameGenerator,
        IWebsocket websocket, IMessenger messenger, ILogger logger)
    {
        _Cache = cache;
        _MacroEditorDialogService = macroEditorDialogService;
        _SNameGenerator = sNameGenerator;
        _Websocket = websocket;
        _Messenger = messenger;
        _Logger = logger;
    }

    public async Task<IEditorWorkspaceItem?> CreateDatakonfigItem(clsDataKonfig dk, bool isReadOnly = false)
    {
        await Task.CompletedTask;
        return new DataKonfigItem(dk, _Messenger)
        {
            ControlMessenger = _Messenger,
            IsReadOnly = isReadOnly
        };
    }

    public async Task<IEditorWorkspaceItem?> CreateMacroItem(clsMacroVorlage macroTemplate)
    {
        clsMacroTemplateMetaDataParser templateParser = new(macroTemplate);

        // A null return tells the caller that creation was refused, either by the limit or by a
        // missing count.
        var canContinue = await CanCreateMacroBasedOnMaxLimit(macroTemplate, templateParser);

        if (!canContinue)
            return null;

        clsSimpleLogger logger = new("", true);

        // The template's IO schema decides the item type. If any cached XAML schema has that name,
        // the template becomes a custom visual macro item; otherwise it becomes a plain macro
        // item.
        if (_Cache.CachedSchemaXAML.Any(x => x.sName == macroTemplate.MetaData.IOSchema))
            return new CustomVisuMacroItem(macroTemplate, templateParser, _SNameGenerator, _Cache, _Logger, _Websocket, _Messenger)
            {
                ControlMessenger = _Messenger
            };

        return new MacroItem(macroTemplate, templateParser, _SNameGenerator, logger, _Messenger)
        {
            ControlMessenger = _Messenger
        };
    }

    public IEditorWorkspaceItem CreateTextAnnotationItem()
    {
        return new TextAnnotationItem
        {
            ControlMessenger = _Messenger
        };
    }

    private async Task<bool> CanCreateMacroBasedOnMaxLimit(clsMacroVorlage template, clsMacroTemplateMetaDataParser templateParser)
    {
        RequestMacroInstanceOccurencesResult? result = null;

        clsMacroTemplateMetaData? metaData = null;
        bool tryGetOk = templateParser.TryGetFullMetaData(ref metaData);
        // Without readable metadata no limit can be known, so creation is allowed.
        if (!tryGetOk || metaData == null)
            return true;


        var limit = metaData.MaxMacroInstances;
        // A limit of zero or below means the template has no instance limit.
        if (limit <= 0)
            return true;

        var message = new RequestMacroInstanceOccurencesMessage(template);
        _Messenger.Send(message);

        // The reply is read right after Send returns, so it counts only if a recipient answered
        // during the send. With no reply, creation is refused to stay on the cautious side.
        var canContinue = message.HasReceivedResponse && (result = message.Response) != null;
        if (!canContinue)
        {
            // if we couldn't retrieve the message (or nothing was returned)
            // then we can't continue just in case it fails.
            return false;
        }

        // For example, with a limit of 3, a total count of 2 allows creation, while a count of 3
        // or more goes on to the dialog.
        if (result.TotalCount < limit)
        {
            // We are below the limit
            return true;
        }

        // Only a Yes answer opens the details flyout.
        YesNoCancelDialogResult showMoreInformation = await _MacroEditorDialogService.SendMacroInstanceLimitReachedMessage(limit);
        if (showMoreInformation == YesNoCancelDialogResult.Yes)
            ShowOccurenceDetails(template, result.PageCounts, limit);


        // Once the limit is reached, creation is always refused, whatever the user answers.
        return false; // either "Show more information", or "No"
    }

    private void ShowOccurenceDetails(clsMacroVorlage template, Dictionary<EditorPageWrapper, int> pagesAndCounts, int limit)
    {
        // Packs the template, the instance count per page and the limit so the flyout can show
        // where the instances are.
        MacroLimitData data = new(template, pagesAndCounts, limit);

        _Messenger.OpenItemLimitFlyout(data);
    }
}
