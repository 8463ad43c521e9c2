/*
 * Holds an editable list of websocket connectors, each with its own read and write entries, for a
 * WPF editor bound to these properties. LoadConfiguration takes the connectors from the shared
 * DevOpsCache, and the commands edit them. ApplyChanges pushes the list back to the cache and then
 * announces that the connector items were saved. Deletions first ask for a yes/no/cancel
 * confirmation through the message service. New connectors get their name from a prompt loop that
 * rejects blank and duplicate names.
 */
using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Messages.Async;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Factories;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;
using RenreNo.WPF.ViewModels.HostViewsViewModels;

namespace RenreNo.WPF.ViewModels
{
    public partial class HostHostCommunicationEditorViewModel : DevOpsViewModelBase
    {
        DevOpsCache _cache;
        IMessageService _messageService;
        [ObservableProperty]
        private ObservableCollection<clsHostWebsocketConnector> _Connectors = new ObservableCollection<clsHostWebsocketConnector>();

        /// <summary>
        /// The selected connector; the read and write add and remove methods act on it and do
        /// nothing while it is null.
        /// </summary>
        [ObservableProperty]
        private clsHostWebsocketConnector _CurrentItem;

        [ObservableProperty]
        public clsHostWebsocketRead _CurrentReadSelected;

        [ObservableProperty]
        public clsHostWebsocketWrite _CurrentWriteSelected;

        public HostHostCommunicationEditorViewModel(DevOpsCache cache, IMessageService messageService, SiMon_Classes.ILogger logger) : base(messageService, logger)
        {
            _cache = cache;
            _messageService = messageService;
        }


        public IAsyncRelayCommand AddNewHostWebsocketConnectorCommand => new AsyncRelayCommand(AddNewHostWebsocketConnector);
        public IAsyncRelayCommand RemoveHostWebsocketConnectorCommand => new AsyncRelayCommand(RemoveNewHostWebsocketConnector);
        public IAsyncRelayCommand AddHostWebsocketReadCommand => new AsyncRelayCommand(AddHostWebsocketRead);
        public IAsyncRelayCommand RemoveHostWebsocketReadCommand => new AsyncRelayCommand(RemoveHostWebsocketRead);
        public IAsyncRelayCommand AddHostWebsocketWriteCommand => new AsyncRelayCommand(AddHostWebsocketWrite);
        public IAsyncRelayCommand RemoveHostWebsocketWriteCommand => new AsyncRelayCommand(RemoveHostWebsocketWrite);
        public IAsyncRelayCommand ApplyChangesCommand => new AsyncRelayCommand(ApplyChanges);

        public async Task AddNewHostWebsocketConnector()
        {
            var name = await GetUniqueConnectorName();
            // A null name means the prompts ended without an accepted name, so no connector is
            // added.
            if (name == null) return;
            Connectors.Add(new clsHostWebsocketConnector { sName = name });
        }

        public async Task RemoveNewHostWebsocketConnector()
        {
            if (CurrentItem == null) return;
            var answer = await _messageService.SendYesNoCancelRequest("Delete selected WebsocketConnector ?", "Are you sure you want do delete the Selected WebsocketConnector ?", "delete_HostWebSocketConnector");
            // Only an explicit Yes deletes; No and Cancel leave both the list and the selection
            // unchanged.
            if (answer.Result == YesNoCancelDialogResult.Yes)
            {
                Connectors.Remove(CurrentItem);
                // Clearing the selection afterwards keeps the read and write commands from acting
                // on the removed connector.
                CurrentItem = null;
            }
        }

        public Task AddHostWebsocketRead()
        {
            if (CurrentItem == null) return Task.CompletedTask;
            // refHost stores the connector's name as it is at this moment, tying the new read to
            // its owning connector.
            CurrentItem.Reads.Add(new clsHostWebsocketRead { refHost = CurrentItem.sName });
            return Task.CompletedTask;
        }

        public async Task RemoveHostWebsocketRead()
        {
            if (CurrentItem == null || CurrentReadSelected == null) return;
            var answer = await _messageService.SendYesNoCancelRequest("Delete selected WebsocketRead ?", "Are you sure you want to delete the selected WebsocketRead ?", "delete_WebsocketRead");
            if (answer.Result == YesNoCancelDialogResult.Yes)
            {
                CurrentItem.Reads.Remove(CurrentReadSelected);
                CurrentReadSelected = null;
            }
        }

        public Task AddHostWebsocketWrite()
        {
            if (CurrentItem == null) return Task.CompletedTask;
            // As with reads, the new write records the current connector name as its refHost.
            CurrentItem.Writes.Add(new clsHostWebsocketWrite { refHost = CurrentItem.sName });
            return Task.CompletedTask;
        }

        public async Task RemoveHostWebsocketWrite()
        {
            if (CurrentItem == null || CurrentWriteSelected == null) return;
            var answer = await _messageService.SendYesNoCancelRequest("Delete selected WebsocketWrite ?", "Are you sure you want to delete the selected WebsocketWrite ?", "delete_WebsocketWrite");
            if (answer.Result == YesNoCancelDialogResult.Yes)
            {
                CurrentItem.Writes.Remove(CurrentWriteSelected);
                CurrentWriteSelected = null;
            }
        }

        /// <summary>
        /// Prompts for a connector name and returns it only once it is neither blank nor already
        /// used. It returns null as soon as a prompt result is not the string case.
        /// </summary>
        internal async Task<string?> GetUniqueConnectorName()
        {
            InputDialogResult input = await _messageService.SendUserInputRequest("Please enter a name for the new Connector", "", "");
            if (input.IsT0)
            {
                var message = "";
                bool foundUniqueAndValidName = true;

                if (string.IsNullOrWhiteSpace(input.AsT0))
                {
                    message = "The inserted name is invalid, please enter a valid name.";
                    foundUniqueAndValidName = false;
                }
                // Both checks run. For a name that fails both, the duplicate message wins, and
                // either failure clears the flag so the retry loop starts.
                if (CheckIfNameExistsAlready(input.AsT0))
                {
                    message = "The inserted name exists already, please enter a new name.";
                    foundUniqueAndValidName = false;
                }
                if (foundUniqueAndValidName)
                    return input.AsT0;

                while (!foundUniqueAndValidName)
                {
                    // Each retry shows the reason for the last rejection as the prompt text.
                    input = await _messageService.SendUserInputRequest(message, "", "");

                    // Either non-string outcome aborts naming and returns null instead of
                    // prompting again.
                    if (input.IsT1 || input.IsT2)
                        return null;
                    if (input.IsT0)
                    {

                        if (string.IsNullOrWhiteSpace(input.AsT0))
                        {
                            message = "The inserted name is invalid, please enter a valid name.";
                        }
                        else if (CheckIfNameExistsAlready(input.AsT0))
                        {
                            message = "The inserted name exists already, please enter a new name.";
                        }
                        else
                            return input.AsT0;
                    }
                }
            }
            // Reached when the very first prompt does not yield a string.
            return null;
        }

        internal bool CheckIfNameExistsAlready(string name)
        {
            // string.Equals is ordinal and case-sensitive, so with Host1 present, host1 is
            // accepted as a new name.
            return Connectors.Any(x => x.sName.Equals(name));
        }

        public void LoadConfiguration()
        {
            Connectors = new ObservableCollection<clsHostWebsocketConnector>();
            // Assigning through the generated property raises a change notification, so the bound
            // view picks up the cache's connectors.
            Connectors = _cache.CachedHostWebsocketConnectors;
        }

        public Task ApplyChanges()
        {
            // Writes the edited collection back to the cache, then sends the saved notice tagged
            // with the host websocket connector content kind.
            _cache.CachedHostWebsocketConnectors = Connectors;
            _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.IO_HostWebsocketConnector);
            return Task.CompletedTask;
        }
    }
}
