using System.Threading.Tasks;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using SiMon_Classes;

namespace RenreNo.WPF.ViewModels
{
    public partial class EnvironmentVariablesViewModel : DevOpsViewModelCacheBase
    {
        private readonly IDevOpsWebsocketSender _Sender;

        /// <summary>
        /// The toolkit generates a bindable VariableName property from this field, and it starts
        /// empty rather than null.
        /// </summary>
        [ObservableProperty]
        private string _VariableName = "";

        [ObservableProperty]
        private string _VariableValue = "";

        public EnvironmentVariablesViewModel(
            DevOpsCache cache,
            IDevOpsWebsocketSender sender,
            IMessageService messageService,
            ILogger logger) : base(cache, messageService, logger)
        {
            _Sender = sender;
        }

        /// <summary>
        /// The toolkit generates an async SetEnvironmentVariableCommand from this method for the
        /// view to bind.
        /// </summary>
        [RelayCommand]
        private async Task SetEnvironmentVariable()
        {
            // Each bound property is read once, so the checks and the send use the same strings.
            string name = VariableName;
            string value = VariableValue;

            if (string.IsNullOrWhiteSpace(name))
            {
                await ShowToast("Variable name cannot be empty");
                return;
            }

            // An empty or whitespace value is still sent. Only null stops here, and it shows no
            // toast.
            if (value == null) return;

            _Sender.SendSetEnvironmentVariable(name, value);
            // The toast comes straight after the send call and does not wait for any reply.
            await ShowToast("Environment variable has been sent");
        }
    }
}
