/*
 * Offers a debug command that wipes all host data through the websocket sender after two
 * confirmations, then reloads the host and closes the control. The sender is taken from the
 * websocket handler once in the constructor, which throws if the sender is null. A busy message is
 * shown for the whole operation and cleared in a finally block, so every early return also removes
 * it. Wrong confirmation text shows a local toast through the two toast properties.
 */
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using PelroVan.WPF.Business;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.ViewModels
{
    public class DebugMenuViewModel : DevOpsViewModelCacheBase
    {
        private readonly IDevOpsWebsocketHandler _WebsocketHandler;
        private readonly IDevOpsWebsocketSender _WebsocketSender;

        private bool _IsToastVisible;
        private string _ToastMessage = "";

        public DebugMenuViewModel(DevOpsCache cache, IDevOpsWebsocketHandler websocketHandler, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
        {
            _WebsocketHandler = websocketHandler;
            _WebsocketSender = websocketHandler.Sender ?? throw new ArgumentException("Sender was null");
        }

        public IAsyncRelayCommand DeleteAllHostDataCommand
        {
            get => new AsyncRelayCommand(DeleteAllHostData, () => true);
        }

        public bool IsToastVisible
        {
            get => _IsToastVisible;
            set => SetProperty(ref _IsToastVisible, value);
        }

        public string ToastMessage
        {
            get => _ToastMessage;
            set => SetProperty(ref _ToastMessage, value);
        }

        private async Task DeleteAllHostData()
        {
            var sender = _WebsocketSender;
            string cacheID = _Cache.Identifier;

            try
            {
                // Holding Ctrl pre-fills the input with the exact confirmation phrase, so the user
                // does not have to type it.
                var ctrlPressed = HotkeyHelper.CtrlPressed();
                _MessageService.SendBusyMessage(true, "Please wait, deletion in action", false, cacheID);

                string suggestion = ctrlPressed ? "I REALLY WANT TO DELETE ALL DATA" : "";
                string phrase = await GetUserInput("Please enter the following to continue: I REALLY WANT TO DELETE ALL DATA", "Confirm action", suggestion);
                // Empty or whitespace input is treated as a cancel and returns without a toast.
                if (string.IsNullOrWhiteSpace(phrase))
                    return;

                // The phrase is compared ordinally while ignoring case, so the same words typed in
                // lowercase also pass.
                if (StringComparer.OrdinalIgnoreCase.Equals("I REALLY WANT TO DELETE ALL DATA", phrase) is false)
                {
                    await ShowToastMessage("Wrong input");
                    return;
                }

                var yesNoResult = await _MessageService.SendYesNoCancelRequest("Caution!", "This will delete all host data and reset the host to null. This action is irreversible and cannot be cancelled. Do you want to continue?", "delete_all_host_data");
                if (yesNoResult.Result != SiMon_Common.Messages.Async.YesNoCancelDialogResult.Yes)
                    return;

                var tokenSource = new CancellationTokenSource();
                var token = tokenSource.Token;
                var progress = new Progress<string>(msg => System.Diagnostics.Trace.TraceInformation(msg));

                // Both sends run on a pool thread in order, and the reload request is only sent
                // after the delete call has returned.
                await Task.Run(() =>
                {
                    sender.SendDeleteAllDataRequestAndWaitForAnswer(token, 10, progress);
                    sender.SendReloadHostRequestAndWaitUntilFinished(token, AppSettings.TimeoutWaitingForReload, progress);
                });

                await _MessageService.SendNotification("Logging off", "Host data was deleted. You will now be logged off, please reconnect afterwards.");
                await _MessageService.SendCloseControlMessage(cacheID, false, "Logging off after host data deletion");
            }
            finally
            {
                _MessageService.SendBusyMessage(false, "", false, "");
            }
        }

        private async Task ShowToastMessage(string message)
        {
            // Hiding the toast first and pausing briefly makes setting the flag back to true a
            // real change. A toast that is already visible therefore raises its change
            // notification again.
            IsToastVisible = false;

            await Task.Delay(50);

            ToastMessage = message;
            IsToastVisible = true;
        }
    }
}
