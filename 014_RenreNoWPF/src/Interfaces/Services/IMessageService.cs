/*
 * Declares the service through which view models send app-wide UI messages (busy state, login
 * results, closing, reloading or switching content, toasts, save and change notices, DataKonfig
 * and detail windows) and raise user dialogs. GetMessenger exposes the underlying CommunityToolkit
 * IMessenger, so types can register for the same messages directly. Most notifications return a
 * Task, but busy and login messages return void. Dialog requests return their answer as a result
 * object, a bool, a string or a OneOf union that keeps a valid answer apart from Cancelled and
 * Invalid. Of the methods that return a dialog result, only the file-path and directory-path
 * requests return synchronously.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Messages.Async;
using SiMon_Classes;
using SiMon_Common.Messages.Async;
using SiMon_Common;
using CommunityToolkit.Mvvm.Messaging;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Models;
using SiMon_Common.Enums;
using PelroVan.WPF.MacroEditorV2.Models;


namespace RenreNo.WPF.Interfaces.Services
{
    public interface IMessageService
    {
        /// <summary>
        /// Gives callers the messenger itself, for registering recipients or sending message types
        /// that have no helper here.
        /// </summary>
        IMessenger GetMessenger();
        
        // Sends a busy notification message to all subscribers
        void SendBusyMessage(bool busyValue, string message = "", bool globalBusy = false, string localID = "");
        /// <summary>
        /// Socket, startup schema, XAML tag and theme are optional, defaulting to null, empty
        /// strings and CurrentAppTheme.Undefined, so a caller may pass only the profile and the
        /// success flag.
        /// </summary>
        void SendUserLoginAttemptMessage(clsUserProfile profile, bool successful, IWebsocket socket = null, 
                                                        string startupSchema = "", string userXamlTag ="", 
                                                        CurrentAppTheme theme = CurrentAppTheme.Undefined);

        /// <summary>
        /// Both this and the reload request name their target by identifier and share the same
        /// optional confirmation flag and reason, which default to false and empty.
        /// </summary>
        Task SendCloseControlMessage(string controlIdentifier, bool askBeforeClosing = false, string reason = "");
        Task SendHostReloadMessage(string controlIdentifier, bool askBeforeClosing = false, string reason = "");
        /// <summary>
        /// The target view is passed as a Type, not an instance; the extra parameter, window flag
        /// and header are optional.
        /// </summary>
        Task SendSwitchContentMessage(string instanceIdentifier, Type targetView, object additionalParameter = null, bool showAsWindow = false, string header = "");
        Task SendUserPasswordChangedMessage();
        Task SendToastMessage(string message);
        /// <summary>
        /// Carries three separate counts: added, removed and updated items.
        /// </summary>
        Task SendChangeCountMessage(int addedItems, int removedItems, int updatedItems);
        /// <summary>
        /// Defaults to SavableContent.Unspecified; isInformationOnly marks the message as a notice rather
        /// than a request to act.
        /// </summary>
        Task SendItemsHaveBeenSavedMessage(SavableContent itemType = SavableContent.Unspecified, object additionalInfo = null, bool isInformationOnly = false);
        /// <summary>
        /// pushImmediately defaults to false.
        /// </summary>
        Task SendPushDataKonfigValueMessage(List<clsDataKonfig> dataKonfigs, object value, bool pushImmediately = false);
        Task SendOpenDataKonfigEditWindowMessage(clsCacheBase cache, DataKonfigEditMode mode, clsDataKonfig datakonfig = null);
        Task SendOpenDataKonfigValueChangeWindowMessage(DevOpsCache cache, List<clsDataKonfig> datakonfigs);
        Task SendOpenDataKonfigPropertyChangeWindowMessage(DevOpsCache cache, List<clsDataKonfig> datakonfigs);
        Task SendMainMenuOpenChangedMessage(bool isOpen);
        Task SendOpenDetailViewMessage(IDevOpsChangeable item);
        Task SendOpenDataKonfigExportWindowMessage(DevOpsCache cache, List<clsDataKonfig> dks);
        Task SendOpenEditorCacheSyncStatusWindowMessage(DevOpsCache cache, EditorItemFinderResult result);
        Task SendOpenDatakonfigDiagramWindowMessage(DevOpsCache cache, List<clsDataKonfig> dks);

        /// <summary>
        /// All three strings default to empty, so the dialog can be raised with no arguments at
        /// all.
        /// </summary>
        Task<InputDialogResult> SendUserInputRequest(string message = "", string title = "", string suggestion = "");
        MultipleInputDialogResult SendFilePathRequest(string fileFilter = "", bool allowMultiSelect = false, string startupLocation = null);
        MultipleInputDialogResult SendDirectoryPathRequest(bool allowMultiSelect = false, string startupLocation = null);
        Task<bool> SendNotification(string title, string message);
        /// <summary>
        /// Button focus defaults to Negative and the default answer to Cancel; messageIdentifier
        /// names the question that dontAskMeAgain refers to.
        /// </summary>
        Task<YesNoCancelMessageResults> SendYesNoCancelRequest(string title, string message,
            string messageIdentifier, YesNoCancelDialogButtonFocus buttonFocus = YesNoCancelDialogButtonFocus.Negative,
            bool dontAskMeAgain = false, YesNoCancelDialogResult defaultAnswer = YesNoCancelDialogResult.Cancel);

        Task<PasswordDialogResult> SendPasswordRequest(string title, string message);
        /// <summary>
        /// A OneOf value holds exactly one case: the created-instances result, Cancelled or
        /// Invalid.
        /// </summary>
        Task<OneOf.OneOf<CreateMultipleMacroInstancesMessageResult, Cancelled, Invalid>> SendCreateMultipleMacroInstancesMessage(DevOpsCache cache, clsMacroVorlage template);
        
        /// <summary> Execute XamlType selection window </summary>
        Task<OneOf.OneOf<NameAndXamlType, Cancelled, Invalid>> SendXamlTypeSelectionRequest();

        /// <summary> Execute trigger selection window </summary>
        /// <returns>Returns the trigger as text on success. Empty string on invalid</returns>
        Task<string> SendTriggerSelectionRequest(List<string> availableTrigger);

        Task<MultipleInputDialogResult> SendMultiSelectionRequest(string title, string message,
                                                List<string> possibleChoices);

        /// <summary>
        /// Takes two clsBilder values, one cached and one from a package; the result separates a
        /// selection from Cancelled and Invalid.
        /// </summary>
        Task<OneOf.OneOf<RequestImageSelectionResult, Cancelled, Invalid>> SendImageSelectionRequest(clsBilder cachedImage, clsBilder packageImage);
    }
}
