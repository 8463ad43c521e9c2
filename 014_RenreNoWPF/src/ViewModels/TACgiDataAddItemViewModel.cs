/*
 * A dialog view model that builds a new CMI CGI data item from two entered strings. Save trims
 * both, rejects empty values and any pair already in the cache, looks up the data konfig entry for
 * the ref-sName, and passes the new item to InputAccepted. Cancel raises InputCancelled. The host
 * learns the outcome only through these two events.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.Collections.Concurrent;

namespace RenreNo.WPF.ViewModels
{
    /// <summary>
    /// Reusable dialog ViewModel for adding a <see cref="clsConfigCMICGIDATA"/> item via a dialog.
    /// Implements IDialogViewModel.
    /// </summary>
    public partial class TACgiDataAddItemViewModel : DevOpsViewModelCacheBase, IDialogViewModel<clsConfigCMICGIDATA>
    {
        public event EventHandler<clsConfigCMICGIDATA?>? InputAccepted;
        public event EventHandler? InputCancelled;


        [ObservableProperty]
        private string _DivTag = string.Empty;
        [ObservableProperty]
        private string _RefSName = string.Empty;

        /// <summary>
        /// Overwritten by the dictionary lookup on each Save that passes the checks; it stays null
        /// when no entry matches the ref-sName.
        /// </summary>
        clsDataKonfig? _RealDkRef = null;


        public TACgiDataAddItemViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
        {
        }


        // Commands bound by the dialog view
        [RelayCommand]
        private void Save()
        {
            // Whitespace-only input trims to empty and is rejected: for example, "  " shows the
            // DivTag toast and raises no event.
            var divTag = DivTag.Trim();
            if (string.IsNullOrWhiteSpace(divTag))
            {
                _MessageService.SendToastMessage("DivTag needs to be set and valid");
                return;
            }

            var refSName = RefSName.Trim();
            if (string.IsNullOrWhiteSpace(refSName))
            {
                _MessageService.SendToastMessage("Ref-sName needs to be set and valid");
                return;
            }

            // Compares the trimmed values case-sensitively against the existing data items, so "
            // X1 " is checked as "X1".
            if(Cache.ConfigCGIRead_Collect_Data.FirstOrDefault(x=>x.divTag.Equals(divTag) && x.refSName.Equals(refSName)) is not null)
            {
                _MessageService.SendToastMessage("A cmi cgi data item with the same Ref-sName and DivTag already exists");
                return;
            }
            // TryGetValue sets the out field to null when the key is missing, so the new item then
            // carries no data konfig reference.
            _Cache.NewDKCacheDictionary.TryGetValue(refSName, out _RealDkRef);
            var newItem = new clsConfigCMICGIDATA()
            {
                divTag = DivTag,
                RealDKRef = _RealDkRef,
                refSName = RefSName
            };

            // Raised only after every check passes; a failed check shows a toast and raises no
            // event.
            InputAccepted?.Invoke(this, newItem);
        }

        [RelayCommand]
        private void Cancel()
        {
            InputCancelled?.Invoke(this, EventArgs.Empty);
        }
    }
}
