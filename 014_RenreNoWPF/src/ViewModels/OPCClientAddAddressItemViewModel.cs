/*
 * Collects one or more OPC client address items in a dialog and hands them back through
 * InputAccepted, or signals InputCancelled. The input properties are bound fields. CreateItem
 * checks that RefSName names an existing client config in the cache, builds an item for the
 * current AddressType, appends it to a private list and clears the per-item inputs. The list is
 * shown through CreatedItemsView, which has to be refreshed after each change because a plain List
 * raises no change notifications. AcceptResults rejects duplicate identifiers within the batch,
 * and identifiers already on the selected Client's read or write addresses, before raising
 * InputAccepted.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Data;

using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;

using PelroVan.WPF;

using SiMon_Classes;

using RenreNo.WPF.Enums;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.ViewModels
{
    public partial class OPCClientAddAddressItemViewModel : DevOpsViewModelCacheBase, IDialogView<IEnumerable<clsConfigOPCClientItem>>
    {
        #region Properties

        /// <summary>
        /// Default view over _CreatedItems. It does not track changes to the list, so every add,
        /// remove or clear is followed by Refresh.
        /// </summary>
        public ICollectionView CreatedItemsView { get;  }

        #endregion

        /// <summary>
        /// Raised with the internal list instance itself, not a copy. A handler that keeps the list
        /// will see it emptied by the next OnNavigation.
        /// </summary>
        public event EventHandler<IEnumerable<clsConfigOPCClientItem>>? InputAccepted;
        public event EventHandler? InputCancelled;

        [ObservableProperty]
        private clsConfigOPCClientItem? _SelectedCreatedItem;
        /// <summary>
        /// When set, it supplies RefSName through OnClientChanged. It is also the client whose
        /// existing addresses AcceptResults checks for clashes. When it is null, that clash check
        /// is skipped.
        /// </summary>
        [ObservableProperty]
        private clsConfigOPCClient? _Client;
        [ObservableProperty]
        private OPCAddressType _AddressType = OPCAddressType.Read;
        [ObservableProperty]
        private string _RefSName = string.Empty;
        [ObservableProperty]
        private string _NodeID = string.Empty;
        [ObservableProperty]
        private string _DKName = string.Empty;
        /// <summary>
        /// Copied into the item's Faktor and reset to 1 by ClearInputs.
        /// </summary>
        [ObservableProperty]
        private int _Divider = 1;
        private readonly List<clsConfigOPCClientItem> _CreatedItems = [];

        public OPCClientAddAddressItemViewModel(DevOpsCache cache, Interfaces.Services.IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
        {
            CreatedItemsView = CollectionViewSource.GetDefaultView(_CreatedItems);
            // Sets DKName, NodeID and Divider to their defaults. RefSName keeps its initial empty
            // string.
            ClearInputs();
        }

        public override void OnNavigation(object? payload)
        {
            base.OnNavigation(payload);
            // Each navigation into the dialog starts with an empty batch.
            _CreatedItems.Clear();
            CreatedItemsView.Refresh();
        }

        #region Commands

        [RelayCommand]
        private async Task CreateItemAndContinue()
        {
            // Passes false, so the item is only added and the dialog stays open for the next
            // entry.
            await CreateItem(false);

            CreatedItemsView.Refresh();
        }

        [RelayCommand]
        private async Task FillValuesBasedOnSelectedItem()
        {
            clsConfigOPCClientItem? item = SelectedCreatedItem;
            if (item is null) return;

            // Copies the selected item's values back into the inputs so a similar item can be
            // created. The item itself stays in the list.
            SetInputs(item);

            await Task.CompletedTask;
        }

        [RelayCommand]
        private async Task RemoveSelectedItem()
        {
            clsConfigOPCClientItem? item = SelectedCreatedItem;
            if(item is null) return;

            _CreatedItems.Remove(item);
            SelectedCreatedItem = null;

            CreatedItemsView.Refresh();

            await Task.CompletedTask;
        }

        [RelayCommand]
        private void Cancel()
        {
            InputCancelled?.Invoke(this, EventArgs.Empty);
        }

        #endregion Commands

        #region Methods

        private async Task CreateItem(bool finishOnSuccess = true)
        {
            string referenceName = RefSName;
            if (string.IsNullOrWhiteSpace(referenceName))
            {
                await _MessageService.SendToastMessage("Reference name needs to be set and valid");
                return;
            }

            // Case-insensitive, culture-invariant match: a RefSName of "plc1" finds a cache config
            // named "PLC1".
            clsConfigOPCClient? doesReferenceConfigExist = _Cache.ConfigOPCClient_Collect.FirstOrDefault(x => x.SName.Equals(referenceName, StringComparison.InvariantCultureIgnoreCase));
            if (doesReferenceConfigExist is null)
            {
                await _MessageService.SendToastMessage($"Reference configuration '{referenceName}' for address does not exist");
                return;
            }

            // Any AddressType other than Read or Write yields null and ends in the failure toast.
            clsConfigOPCClientItem? item = AddressType switch
            {
                OPCAddressType.Read => CreateReadAddress(referenceName),
                OPCAddressType.Write => CreateWriteAddress(referenceName),
                _ => null,
            };
            if (item is null)
            {
                await _MessageService.SendToastMessage("Failed to create item");
                return;
            }

            _CreatedItems.Add(item);
            // Only the per-item fields are cleared. RefSName stays, so several items for one
            // reference can be entered in a row.
            ClearInputs();
            if (finishOnSuccess)
            {
                AcceptResults();
            }
        }

        [RelayCommand]
        private void AcceptResults()
        {
            if(_CreatedItems.Count == 0)
            {
                _MessageService.SendToastMessage("No items created. Add items first.");
            }
            else
            {
                bool result = CheckIfCreatedItemsAreOk();
                if (result == false) return;

                InputAccepted?.Invoke(this, _CreatedItems);
            }
        }

        private bool CheckIfCreatedItemsAreOk()
        {
            // Identifiers are lowered so duplicates are found regardless of case. Two items whose
            // identifiers are "A" and "a" give a list of 2 and a distinct list of 1, so the check
            // fails.
            List<string> addressIdentifiers = [.. _CreatedItems.Select(x => x.GetIdentifier().ToLower())];
            List<string> distinctAddressIdentifiers = [.. addressIdentifiers.Distinct()];

            if (addressIdentifiers.Count != distinctAddressIdentifiers.Count)
            {
                _MessageService.SendToastMessage("Two or more items share the same identifier (refsname + dk-name). Remove the duplicate entries and try again.");
                return false;
            }

            clsConfigOPCClient? client = Client;
            // With no selected client there is nothing to compare against, so the batch passes.
            if (client is null) return true;

            // The current AddressType is applied to the whole batch. An unknown type maps to an
            // empty collection, which passes the check below.
            IEnumerable<clsConfigOPCClientItem>? addresses = AddressType switch
            {
                OPCAddressType.Read => client.ReadAddrs,
                OPCAddressType.Write => client.WriteAddrs,
                _ => new ObservableCollection<clsConfigOPCClientItem>()
            };
            if (addresses is null || addresses.Any() is false)
            {
                return true;
            }
            List<string> existingAddressIdentifiers = [.. addresses.Select(x => x.GetIdentifier().ToLower())];

            // Both sides are lowered, so matching is case-insensitive. Intersect yields distinct
            // values, so the toast lists each clashing identifier once.
            IEnumerable<string> doesItemAlreadyExist = existingAddressIdentifiers.Intersect(addressIdentifiers);

            if (doesItemAlreadyExist.Any())
            {
                string identifiers = string.Join(", ", doesItemAlreadyExist);

                _MessageService.SendToastMessage($"For some of the created items, the client item already contains addresses with the same identifier. The addresses are: {identifiers}");
                return false;
            }

            return true;
        }

        private clsConfigOPCClientItem CreateReadAddress(string name)
        {
            clsConfigOPCClientItem it = new()
            {
                RefSName = name,
                Faktor = Divider,
                NodeID = NodeID, 
                DKName = DKName
            };

            return it;
        }

        private clsConfigOPCClientItem CreateWriteAddress(string name)
        {
            clsConfigOPCClientItem it = new()
            {
                RefSName = name,
                Faktor = Divider,
                NodeID = NodeID,
                DKName = DKName
            };

            return it;
        }

        private void SetInputs(clsConfigOPCClientItem item)
        {
            RefSName = item.RefSName;
            DKName = item.DKName;
            Divider = item.Faktor;
            NodeID = item.NodeID;
        }

        [RelayCommand]
        private void ClearInputs()
        {
            DKName = string.Empty;
            Divider = 1;
            NodeID = string.Empty;
        }

        partial void OnClientChanged(clsConfigOPCClient? value)
        {
            if (value is null) return;

            // Prefills the reference with the client's SName. Setting Client to null leaves
            // RefSName unchanged.
            RefSName = value.SName;
        }

        #endregion Methods
    }
}
