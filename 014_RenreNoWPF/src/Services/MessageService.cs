/*
 * Gives callers one place to raise dialogs and broadcast application messages. Dialog requests are
 * forwarded to ISimonDialogService with little change, while notifications are wrapped in message
 * objects and sent on the IMessenger obtained from that dialog service at construction. Most
 * senders fire a message and return at once; the request-style messages instead check whether a
 * recipient replied and await that reply. Closing a control and reloading a host can first ask for
 * confirmation, and they send nothing unless the answer is Yes.
 */
using CommunityToolkit.Mvvm.Messaging;
using OneOf;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Messages.Async;
using SiMon_Common.ReturnValues;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Messages.Async;
using RenreNo.WPF.Models;
using System.Collections.Generic;
using SiMon_Common.Packages;

namespace RenreNo.WPF.Services;

public class MessageService : IMessageService
{
    private readonly ISimonDialogService _DialogService;
    /// <summary>
    /// Taken once in the constructor, so every message from this instance goes through the
    /// messenger the dialog service returned at that moment.
    /// </summary>
    private readonly IMessenger _Messenger;

    public MessageService(ISimonDialogService dialogService)
    {
        _DialogService = dialogService;
        _Messenger = dialogService.GetMessenger();
    }

    /// <summary>
    /// Returns the messenger captured at construction, the same one all senders here use.
    /// </summary>
    public IMessenger GetMessenger() => _Messenger;

    public void SendBusyMessage(
        bool busyValue,
        string message = "",
        bool globalBusy = false,
        string localID = ""
    )
    {
        _Messenger.Send(new BusyMessage(busyValue, message, globalBusy, localID));
    }

    public void SendUserLoginAttemptMessage(
        clsUserProfile profile,
        bool successful,
        IWebsocket? socket = null,
        string startupSchema = "",
        string userXamlTag = "",
        CurrentAppTheme theme = CurrentAppTheme.Dark
    )
    {
        // Nullable annotations are not enforced at runtime, so a null passed by a caller is
        // normalised to an empty string before it reaches the message.
        startupSchema ??= "";
        userXamlTag ??= "";

        _Messenger.Send(new UserLoginAttemptMessage(
            profile,
            successful,
            socket,
            startupSchema,
            userXamlTag,
            theme
        ));
    }

    public async Task SendCloseControlMessage(
        string controlIdentifier,
        bool askBeforeClosing = false,
        string reason = ""
    )
    {
        if (askBeforeClosing)
        {
            const string questionText = $"Do you want to close the current connection?";
            const string messageIdentifier = "close_connection";

            // Yes is passed as the default answer and the don't-ask-again option is offered; No
            // and Cancel both return without sending anything.
            var resultAnswer = await SendYesNoCancelRequest("Are you sure?", questionText, messageIdentifier, YesNoCancelDialogButtonFocus.Positive, true, YesNoCancelDialogResult.Yes);
            var result = resultAnswer.Result;

            if (result != YesNoCancelDialogResult.Yes)
            {
                return;
            }
        }

        var message = new CloseControlRequestMessage(controlIdentifier, reason);
        _Messenger.Send(message);
    }

    public async Task SendHostReloadMessage(
        string controlIdentifier,
        bool askBeforeClosing = false,
        string reason = ""
    )
    {
        if (askBeforeClosing)
        {
            const string questionText = $"Do you want to reload the remote host?";
            const string messageIdentifier = "reload_remote_host";

            // Same confirmation flow as SendCloseControlMessage, under its own message identifier.
            var resultAnswer = await SendYesNoCancelRequest("Are you sure?", questionText, messageIdentifier, YesNoCancelDialogButtonFocus.Positive, true, YesNoCancelDialogResult.Yes);
            var result = resultAnswer.Result;

            if (result != YesNoCancelDialogResult.Yes)
            {
                return;
            }
        }

        var message = new ReloadHostMessageAsync(controlIdentifier, reason);
        _Messenger.Send(message);
    }

    public async Task<InputDialogResult> SendUserInputRequest(
        string message = "",
        string title = "",
        string suggestion = ""
    )
    {
        var result = await _DialogService.SendUserInputRequest(message, title, suggestion);

        return result;
    }

    public async Task<OneOf<NameAndXamlType, Cancelled, Invalid>> SendXamlTypeSelectionRequest()
    {
        return await _DialogService.SendXamlTypeSelectionRequest();
    }

    public async Task<OneOf<CreateMultipleMacroInstancesMessageResult, Cancelled, Invalid>> SendCreateMultipleMacroInstancesMessage(
        DevOpsCache cache,
        clsMacroVorlage template
    )
    {
        var requestMessage = new CreateMultipleMacroInstancesMessageAsync(cache, template);
        // The reply, if one was given, is awaited below through the message's response.
        _Messenger.Send(requestMessage);

        // Without a reply there is nothing to await, so the result is Invalid; a reply flagged
        // Cancelled maps to Cancelled, and any other reply is returned as the first case.
        if (requestMessage?.HasReceivedResponse ?? false)
        {
            var response = await requestMessage.Response;

            if (response.Cancelled)
                return Cancelled.Default;

            return response;
        }

        return Invalid.Default;
    }

    public MultipleInputDialogResult SendFilePathRequest(
        string fileFilter = "",
        bool allowMultiSelect = false,
        string? startupLocation = null
    )
    {
        // Synchronous, unlike most dialog requests here; the result is handed back exactly as the
        // dialog service produced it.
        var result = _DialogService.SendFilePathRequest(fileFilter, allowMultiSelect, startupLocation);

        return result;
    }

    public MultipleInputDialogResult SendDirectoryPathRequest(
        bool allowMultiSelect = false,
        string? startupLocation = null
    )
    {
        var result = _DialogService.SendDirectoryPathRequest(allowMultiSelect, startupLocation);

        return result;
    }

    public async Task<bool> SendNotification(
        string title,
        string message
    )
    {
        var result = await _DialogService.SendNotification(title, message);

        return result;
    }

    public async Task<YesNoCancelMessageResults> SendYesNoCancelRequest(
        string title,
        string message,
        string messageIdentifier,
        YesNoCancelDialogButtonFocus buttonFocus = YesNoCancelDialogButtonFocus.Negative,
        bool dontAskMeAgain = false,
        YesNoCancelDialogResult defaultAnswer = YesNoCancelDialogResult.Cancel
    )
    {
        // The icon is always the question mark and callers cannot change it; the remaining
        // settings are passed by name, so their order here differs from this method's parameters.
        var resultAnswer = await _DialogService.SendYesNoCancelRequest(title, message, messageIdentifier, dialogIconKind: DialogIconKind.QuestionMark, defaultAnswer: defaultAnswer, dontAskMeAgain: dontAskMeAgain, buttonFocus: buttonFocus);

        return resultAnswer;
    }

    public async Task<PasswordDialogResult> SendPasswordRequest(
        string title,
        string message
    )
    {
        var result = await _DialogService.SendPasswordRequest(title, message);
        return result;
    }

    public async Task<string> SendTriggerSelectionRequest(List<string> availableTrigger)
    {
        return await _DialogService.SendTriggerSelectionRequest(availableTrigger);
    }

    public async Task<MultipleInputDialogResult> SendMultiSelectionRequest(
        string title,
        string message,
        List<string> possibleChoices
    )
    {
        // The underlying call takes the choices first and the message and title last; the null and
        // true arguments are fixed here and cannot be set by callers.
        var result = await _DialogService.SendValueSelectionRequest(possibleChoices, null, true, message, title);
        return result;
    }

    public async Task SendSwitchContentMessage(
        string instanceIdentifier,
        Type targetView,
        object? additionalParameter = null,
        bool showAsWindow = false,
        string header = ""
    )
    {
        var requestMessage = new SwitchContentMessageAsync(instanceIdentifier, targetView, additionalParameter, showAsWindow, header);
        // Send returns the message it was given, so this awaits the message itself; unlike
        // SendOpenDetailViewMessage, there is no HasReceivedResponse check first.
        await _Messenger.Send(requestMessage);
    }

    public async Task SendUserPasswordChangedMessage()
    {
        var requestMessage = new UserPasswordChangedMessage();
        _Messenger.Send(requestMessage);

        // Messenger.Send delivers to registered recipients synchronously, so they have already run
        // when it returns; the await only fills the Task-returning signature, as in the other
        // fire-and-forget senders below.
        await Task.CompletedTask;
    }

    public async Task SendToastMessage(string message)
    {
        var requestMessage = new ToastNotificationMessage(message);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }

    public async Task SendChangeCountMessage(
        int addedItems,
        int removedItems,
        int updatedItems
    )
    {
        var requestMessage = new ChangeCountMessage(addedItems, removedItems, updatedItems);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }

    public async Task SendItemsHaveBeenSavedMessage(
        SavableContent itemType = SavableContent.Unspecified,
        object? additionalInfo = null,
        bool isInformationOnly = false
    )
    {
        // With the defaults, the content type is Unspecified and the message is not marked as
        // information only.
        var requestMessage = new ItemsHaveBeenSavedMessage(itemType, additionalInfo, isInformationOnly);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }

    public async Task SendPushDataKonfigValueMessage(List<clsDataKonfig> dataKonfigs, object value, bool pushImmediately = false)
    {
        // pushImmediately defaults to false and is forwarded unchanged with the list and value.
        var requestMessage = new PushDataKonfigValueMessage(dataKonfigs, value, pushImmediately);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }

    public async Task SendOpenDataKonfigEditWindowMessage(clsCacheBase cache, DataKonfigEditMode mode, clsDataKonfig datakonfig = null)
    {
        // datakonfig defaults to null and is forwarded as is, together with the cache and edit
        // mode.
        var requestMessage = new OpenDataKonfigEditWindowMessage(cache, mode, datakonfig);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }

    public async Task SendOpenDataKonfigValueChangeWindowMessage(DevOpsCache cache, List<clsDataKonfig> datakonfigs)
    {
        var requestMessage = new OpenChangeDataKonfigValueWindowMessage(cache, datakonfigs);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }

    public async Task SendOpenDataKonfigPropertyChangeWindowMessage(DevOpsCache cache, List<clsDataKonfig> datakonfigs)
    {
        // The value and property change windows use separate message types over the same cache and
        // list.
        var requestMessage = new OpenChangeDataKonfigPropertyWindowMessage(cache, datakonfigs);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }

    public async Task SendMainMenuOpenChangedMessage(bool isOpen)
    {
        var requestMessage = new MainMenuOpenChangedMessage(isOpen);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }

    /// <summary>
    /// Unlike most senders here, this awaits the reply, if one was given, so callers wait until it
    /// completes.
    /// </summary>
    public async Task SendOpenDetailViewMessage(IDevOpsChangeable item)
    {
        var requestMessage = new OpenDetailViewMessageAsync(item);
        _Messenger.Send(requestMessage);
        // Response may only be read after a recipient has replied, so without a reply the method
        // returns at once.
        if (requestMessage.HasReceivedResponse)
            await requestMessage.Response;
    }

    public async Task SendOpenDataKonfigExportWindowMessage(DevOpsCache cache, List<clsDataKonfig> dks)
    {
        var requestMessage = new OpenDataKonfigExportWindowMessage(cache, dks);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }

    public async Task SendOpenEditorCacheSyncStatusWindowMessage(DevOpsCache cache, EditorItemFinderResult result)
    {
        var requestMessage = new OpenEditorCacheOutOfSyncWindowMessage(cache, result);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }

    public async Task<OneOf<RequestImageSelectionResult, Cancelled, Invalid>> SendImageSelectionRequest(clsBilder cachedImage, clsBilder packageImage)
    {
        // Both images are passed through unchanged, and the three-way result is returned as the
        // dialog service produced it.
        var result = await _DialogService.SendImageSelectionRequest(cachedImage, packageImage);

        return result;
    }

    public async Task SendOpenDatakonfigDiagramWindowMessage(DevOpsCache cache, List<clsDataKonfig> dks)
    {
        var requestMessage = new OpenDataKonfigDiagramMessage(cache, dks);
        _Messenger.Send(requestMessage);

        await Task.CompletedTask;
    }
}
