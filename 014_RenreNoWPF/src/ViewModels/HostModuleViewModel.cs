/*
 * Shows the host modules held by the module manager through a sorted, name-filtered collection
 * view, and runs at most one module command or request at a time. Navigating to the view, the
 * update command and the end of an interaction all reload module info from the manager. Each
 * reload then restores the previous selection by name or falls back to the first module. Execution
 * messages that arrive while an interaction is current are ignored; otherwise the interaction is
 * stored and started, and its task is returned as the message reply. When the interaction signals
 * that it wants to close, the state is cleared and the modules are reloaded.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Messages.Async;
using RenreNo.WPF.Models;
using System.ComponentModel;
using System.Windows.Data;

namespace RenreNo.WPF.ViewModels
{
    public partial class HostModuleViewModel : DevOpsViewModelCacheBase,
                                                IRecipient<NewModuleCommandExecutionMessage>,
                                                IRecipient<NewModuleRequestExecutionMessage>,
                                                IRecipient<ModuleInteractionFilterUpdateMessage>
    {
        private readonly IHostModuleManager _HostModuleManager;

        /// <summary>
        /// Serialises creation and disposal of the shared cancellation source used by updates.
        /// </summary>
        private readonly SemaphoreSlim _UpdateSemaphore = new(1, 1);
        private CancellationTokenSource? _UpdateCancellationSource;

        public HostModuleViewModel(DevOpsCache cache, IHostModuleManager hostServiceManager, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
        {
            _HostModuleManager = hostServiceManager;
            // The default view is taken over the manager's own collection, so Refresh after an
            // update re-reads it, sorted by ModuleName ascending and filtered by HostModuleFilter.
            HostModulesView = CollectionViewSource.GetDefaultView(hostServiceManager.HostModules);
            HostModulesView.SortDescriptions.Add(new SortDescription("ModuleName", ListSortDirection.Ascending));
            HostModulesView.Filter = HostModuleFilter;
        }

        public ICollectionView HostModulesView { get; }

        [ObservableProperty] private HostModuleData? _SelectedModule;
        [ObservableProperty] private bool _IsAdvancedFilterVisible = false;
        [ObservableProperty] private bool _HasConnectedModules = false;

        [ObservableProperty] private bool _InteractionIsBeingExecuted = false;
        [ObservableProperty] private HostModuleInteractionExecution? _CurrentlyExecutedInteraction;

        [ObservableProperty] private string _ModuleFilterString = string.Empty;
        [ObservableProperty] private string _InteractionFilterString = string.Empty;

        /// <summary>
        /// The reload starts only after the base class has handled the payload.
        /// </summary>
        public override async void OnNavigation(object payload)
        {
            base.OnNavigation(payload);
            await UpdateHostModuleCollection();
        }

        [RelayCommand]
        private async Task UpdateHostModuleCollection()
        {
            await SetCancellationTokenSource();

            string? previouslySelectedModuleName = SelectedModule?.ModuleName;
            // The old name is kept so the same module can be reselected by a case-insensitive name
            // match after the reload; if none matches, the first module is chosen.
            SelectedModule = null;

            CancellationToken? token = _UpdateCancellationSource?.Token;
            if (token is null)
                return;

            // A false result shows a toast and returns, leaving the view, the connected flag and
            // the cleared selection as they are.
            bool updated = await _HostModuleManager.UpdateHostModuleInfo(token.Value, 10, null);
            if (!updated)
            {
                await ShowToast("Failed to update host services");
                return;
            }

            HostModulesView.Refresh();
            HasConnectedModules = _HostModuleManager.HostModules.Count > 0;

            if (HasConnectedModules)
            {
                if (!string.IsNullOrWhiteSpace(previouslySelectedModuleName))
                    SelectedModule = _HostModuleManager.HostModules.FirstOrDefault(x => x.ModuleName.Equals(previouslySelectedModuleName, StringComparison.CurrentCultureIgnoreCase));

                if (SelectedModule is null)
                    SelectedModule = _HostModuleManager.HostModules.FirstOrDefault();
            }

            await DisposeCancellationTokenSource();
        }

        private async Task SetCancellationTokenSource()
        {
            await _UpdateSemaphore.WaitAsync();
            try
            {
                // A source is created only when none exists, so overlapping updates share one.
                _UpdateCancellationSource ??= new CancellationTokenSource();
            }
            finally
            {
                _UpdateSemaphore.Release();
            }
        }

        private async Task DisposeCancellationTokenSource()
        {
            await _UpdateSemaphore.WaitAsync();
            try
            {
                if (_UpdateCancellationSource != null)
                {
                    _UpdateCancellationSource.Dispose();
                    _UpdateCancellationSource = null;
                }
            }
            finally
            {
                _UpdateSemaphore.Release();
            }
        }

        private bool HostModuleFilter(object item)
        {
            // Items that are not HostModuleData never pass, and a blank filter shows every module.
            // Otherwise the name must contain the filter text ignoring case, so the filter "net"
            // matches "Network".
            if (item is not HostModuleData module)
                return false;

            if (string.IsNullOrWhiteSpace(ModuleFilterString))
                return true;

            if (module.ModuleName.Contains(ModuleFilterString, StringComparison.CurrentCultureIgnoreCase))
                return true;

            return false;
        }

        private void UpdateInteractionFilter(string filterText)
        {
            // Iterates over a list copy of the modules and hands the same filter text to each
            // module.
            var modules = _HostModuleManager.HostModules.ToList();
            foreach (var module in modules)
            {
                module.UpdateFilter(filterText);
            }
        }

        public void Receive(NewModuleCommandExecutionMessage message)
        {
            // Only one interaction runs at a time, so while one is current this recipient sends no
            // reply to the message.
            if (CurrentlyExecutedInteraction != null)
                return;

            var execution = message.CommandExecution;
            SetInteraction(execution);
            message.Reply(StartExecutionTask(execution));
        }

        public void Receive(NewModuleRequestExecutionMessage message)
        {
            if (CurrentlyExecutedInteraction != null)
                return;

            var execution = message.RequestExecution;
            SetInteraction(execution);
            message.Reply(StartExecutionTask(execution));
        }

        public void Receive(ModuleInteractionFilterUpdateMessage message)
        {
            InteractionFilterString = message.UpdatedFilter ?? string.Empty;
        }

        private void SetInteraction(HostModuleInteractionExecution interaction)
        {
            if (CurrentlyExecutedInteraction != null)
                return;

            CurrentlyExecutedInteraction = interaction;
            interaction.WantsToClose += Interaction_WantsToClose;
        }

        private async Task<bool> StartExecutionTask(HostModuleInteractionExecution interaction)
        {
            InteractionIsBeingExecuted = true;
            // The executing flag is set before the start call is awaited, and the resulting task
            // is what the message reply carries.
            return await interaction.StartExecution(1000);
        }

        private async Task Interaction_WantsToClose(object sender, EventArgs e)
        {
            if (sender is not HostModuleInteractionExecution interaction)
                return;

            // Unsubscribing first means a later close signal from the same interaction is not
            // handled again. The state is then cleared so new messages are accepted, and the
            // modules are reloaded.
            interaction.WantsToClose -= Interaction_WantsToClose;

            InteractionIsBeingExecuted = false;
            CurrentlyExecutedInteraction = null;

            await UpdateHostModuleCollection();
        }

        partial void OnModuleFilterStringChanged(string value) => HostModulesView.Refresh();
        /// <summary>
        /// A changed interaction filter is pushed to every module, including one set by a filter
        /// update message, where null becomes an empty string.
        /// </summary>
        partial void OnInteractionFilterStringChanged(string value) => UpdateInteractionFilter(value);
    }
}
