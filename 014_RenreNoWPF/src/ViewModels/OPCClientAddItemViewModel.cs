/*
 * Dialog view model that gathers the fields of a new OPC client configuration and returns the
 * built object through InputAccepted, or signals InputCancelled. Save rejects an empty identifier,
 * or one already used by a config in the cache, before creating the object.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;

using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;

using SiMon_Classes;

using SiMon_Common.Interfaces;

namespace RenreNo.WPF.ViewModels
{
    public partial class OPCClientAddItemViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) : DevOpsViewModelCacheBase(cache, messageService, logger), IDialogViewModel<clsConfigOPCClient>
    {
        #region Properties

        public event EventHandler<clsConfigOPCClient>? InputAccepted;
        public event EventHandler? InputCancelled;

        [ObservableProperty]
        private bool _IsActive;
        [ObservableProperty]
        private int _Interval = 1000;
        [ObservableProperty]
        private string _Description = string.Empty;
        [ObservableProperty]
        private string _SName = string.Empty;
        [ObservableProperty]
        private string _Endpoint = string.Empty;

        #endregion

        [RelayCommand]
        private void Save()
        {
            // SName can be null from binding. The trimmed value is used only for validation.
            string? identifier = SName?.Trim();
            if (string.IsNullOrWhiteSpace(identifier))
            {
                _MessageService.SendToastMessage("Identifier needs to be set and valid");
                return;
            }

            // string.Equals(string) is an ordinal, case-sensitive comparison, so "abc" and "ABC"
            // count as different identifiers here.
            clsConfigOPCClient? doesIdentifierConfigExist = Cache.ConfigOPCClient_Collect.FirstOrDefault(x => x.SName.Equals(identifier));
            if(doesIdentifierConfigExist is not null)
            {
                _MessageService.SendToastMessage("An opc client item with the identifier already exists");
                return;
            }

            // IsActive is stored in Aktiv as 1 for true and 0 for false.
            clsConfigOPCClient configOPCClient = new()
            {
                Bez = Description,
                Interval = Interval,
                Aktiv = IsActive ? 1 : 0,
                SName = SName,
                EndPoint = Endpoint
            };

            InputAccepted?.Invoke(this, configOPCClient);
        }

        [RelayCommand]
        private void Cancel()
        {
            InputCancelled?.Invoke(this, EventArgs.Empty);
        }

        [RelayCommand]
        private void CreateRandomIdentifier()
        {
            // Takes the first 8 characters of the GUID's default hyphenated text, which are the
            // hex digits before the first hyphen, e.g. "3f2a9c1b". Save still checks the result
            // for uniqueness against the cache.
            string identifier = Guid.NewGuid().ToString()[..8];
            SName = identifier;
        }
    }
}
