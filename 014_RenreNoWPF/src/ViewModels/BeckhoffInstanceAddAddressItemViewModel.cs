/*
 * Collects one or more Beckhoff read or write address blocks for a reference configuration and
 * hands them to the caller through InputAccepted. CreateItem checks that RefSName matches a
 * configuration in the cache's ConfigBeckhoff_Collect. It then builds a read or write block from
 * the bound input fields, depending on AddressType, and appends it to _CreatedItems. AcceptResults
 * rejects duplicate identifiers among the created items and against the selected Instance's
 * existing blocks before raising the event. _CreatedItems does not notify bindings, so each change
 * to it is followed by a CreatedItemsView.Refresh call.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using SiMon_Classes;
using PelroVan.WPF;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;

namespace RenreNo.WPF.ViewModels
{
    public partial class BeckhoffInstanceAddAddressItemViewModel : DevOpsViewModelCacheBase, IDialogView<IEnumerable<clsConfigBeckhoffBlock>>
    {
        #region Variables
        /// <summary>
        /// Every value of the device enum, materialised once and exposed to the view through
        /// DeviceTypes.
        /// </summary>
        private readonly List<clsConfigBeckhoffBlock.eBeckhoffDevices> _DeviceTypes
            = Enum.GetValues<clsConfigBeckhoffBlock.eBeckhoffDevices>().ToList();

        [ObservableProperty]
        private BeckhoffAddressType _AddressType = BeckhoffAddressType.Read;

        /// <summary>
        /// A plain list with no change notification; the views only see its current contents after
        /// CreatedItemsView.Refresh.
        /// </summary>
        private readonly List<clsConfigBeckhoffBlock> _CreatedItems = [];

        [ObservableProperty]
        private clsConfigBeckhoffBlock? _SelectedCreatedItem;

        [ObservableProperty]
        private clsConfigBeckhoffNet? _Instance;

        [ObservableProperty]
        private string _RefSName = string.Empty;

        [ObservableProperty]
        private string _DKName = string.Empty;

        [ObservableProperty]
        private clsConfigBeckhoffBlock.eBeckhoffDevices _DeviceType = default;

        [ObservableProperty]
        private string _Type = string.Empty;

        [ObservableProperty]
        private string _Offset = string.Empty;
        #endregion Variables

        #region Contructor
        public BeckhoffInstanceAddAddressItemViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger)
            : base(cache, messageService, logger)
        {
            CreatedItemsView = CollectionViewSource.GetDefaultView(_CreatedItems);
            DeviceTypes = CollectionViewSource.GetDefaultView(_DeviceTypes);
            // Puts the device type, type, offset and DK name inputs into the same state that the
            // Clear command produces.
            ClearInputs();
        }
        #endregion Constructor

        #region Privates
        public override void OnNavigation(object payload)
        {
            base.OnNavigation(payload);
            // Items left from an earlier use of the dialog are dropped, so each navigation starts
            // with an empty list.
            _CreatedItems.Clear();
            CreatedItemsView.Refresh();
        }

        [RelayCommand]
        private async Task CreateItemAndContinue()
        {
            // Passing false keeps the dialog open, so the user can enter the next address with the
            // same reference name.
            await CreateItem(false);
            // Refresh runs even when CreateItem stopped on a validation toast; the list is then
            // unchanged.
            CreatedItemsView.Refresh();
        }

        [RelayCommand]
        private async Task FillValuesBasedOnSelectedItem()
        {
            var item = SelectedCreatedItem;
            if (item is null) return;
            // Copies device type, type, offset and DK name back into the inputs; RefSName stays as
            // it is.
            SetInputs(item);
            await Task.CompletedTask;
        }

        [RelayCommand]
        private async Task RemoveSelectedItem()
        {
            var item = SelectedCreatedItem;
            if (item is null) return;
            // Removes the selected block by reference, and the selection is cleared so the view no
            // longer points at it.
            _ = _CreatedItems.Remove(item);
            SelectedCreatedItem = null;
            CreatedItemsView.Refresh();
            await Task.CompletedTask;
        }

        [RelayCommand]
        private void Cancel()
            => InputCancelled?.Invoke(this, EventArgs.Empty);

        private async Task CreateItem(bool finishOnSuccess = true)
        {
            var referenceName = RefSName;
            if (string.IsNullOrWhiteSpace(referenceName))
            {
                await _MessageService.SendToastMessage("Reference name needs to be set and valid");
                return;
            }

            // Check Instance
            var doesReferenceConfigExist = _Cache.ConfigBeckhoff_Collect.FirstOrDefault(x => x.sName.Equals(referenceName, StringComparison.InvariantCultureIgnoreCase));
            // The lookup ignores case, so an entered "plc1" matches a configuration named "PLC1".
            // The block still stores the name as entered.
            if (doesReferenceConfigExist is null)
            {
                await _MessageService.SendToastMessage($"Reference configuration '{referenceName}' for address does not exist");
                return;
            }

            // Any AddressType other than Read or Write produces null and ends in the "Failed to
            // create item" toast.
            clsConfigBeckhoffBlock? item = AddressType switch
            {
                BeckhoffAddressType.Read => CreateReadAddress(referenceName),
                BeckhoffAddressType.Write => CreateWriteAddress(referenceName),
                _ => null
            };

            if (item is null)
            {
                await _MessageService.SendToastMessage("Failed to create item");
                return;
            }

            _CreatedItems.Add(item);
            // RefSName is not cleared, so consecutive items share the same reference
            // configuration.
            ClearInputs();

            if (finishOnSuccess)
            {
                AcceptResults();
            }
        }

        [RelayCommand]
        private void AcceptResults()
        {
            if (_CreatedItems.Count == 0)
            {
                // The toast task is discarded, so AcceptResults stays synchronous and does not
                // wait for the message.
                _ = _MessageService.SendToastMessage("No items created. Add items first.");
                return;
            }

            if (!CheckIfCreatedItemsAreOk()) return;

            // Hands over the internal list itself, not a copy.
            InputAccepted?.Invoke(this, _CreatedItems);
        }

        private bool CheckIfCreatedItemsAreOk()
        {
            // Check for duplicates in _CreatedItems
            var duplicateIdentifiersLowerAll = _CreatedItems.Select(x => x.GetIdentifier().ToLower()).ToList();
            // Identifiers are lower-cased first, so "Net_A" and "net_a" count as one. A list of
            // three items with two distinct identifiers gives 3 != 2 and is rejected.
            var duplicateIdentifiers = duplicateIdentifiersLowerAll.Distinct().ToList();
            if (duplicateIdentifiersLowerAll.Count != duplicateIdentifiers.Count)
            {
                _ = _MessageService.SendToastMessage("Two or more items share the same identifier (refsname + dk-name). Remove the duplicate entries and try again.");
                return false;
            }

            // Check against existing addresses
            var instance = Instance;
            // Without an instance, only the check for duplicates inside the created list applies.
            if (instance is null) return true;

            // Only the block list that matches the current AddressType is compared.
            var currentAddresses = AddressType switch
            {
                BeckhoffAddressType.Read => (IEnumerable<clsConfigBeckhoffBlock>)instance.ReadBlock,
                BeckhoffAddressType.Write => instance.WriteBlock,
                _ => Array.Empty<clsConfigBeckhoffBlock>()
            };

            if (currentAddresses == null || !currentAddresses.Any()) return true;

            var existingIdentifiersLower = currentAddresses.Select(x => x.GetIdentifier().ToLower()).ToList();
            // Intersect yields each clashing lower-case identifier once, and these make up the
            // list in the toast.
            var duplicateWithExisting = existingIdentifiersLower.Intersect(duplicateIdentifiersLowerAll);

            if (duplicateWithExisting.Any())
            {
                var duplicateIdentifierString = string.Join(", ", duplicateWithExisting);
                _ = _MessageService.SendToastMessage($"For some of the created items, the instance item already contains addresses with the same identifier. The addresses are: {duplicateIdentifierString}");
                return false;
            }

            return true;
        }

        private clsConfigBeckhoffReadBlock CreateReadAddress(string name)
                    => new()
                    {
                        RefBeckhoffNet = name,
                        BeckhoffDevice = DeviceType,
                        BType = Type,
                        Offset = Offset,
                        RefDK = DKName
                    };

        private clsConfigBeckhoffWriteBlock CreateWriteAddress(string name)
            => new()
            {
                RefBeckhoffNet = name,
                BeckhoffDevice = DeviceType,
                BType = Type,
                Offset = Offset,
                RefDK = DKName
            };

        /// <summary>
        /// Sets the inputs one property at a time, so each change raises its own notification.
        /// </summary>
        private void SetInputs(clsConfigBeckhoffBlock item)
        {
            DeviceType = item.BeckhoffDevice;
            Type = item.BType;
            Offset = item.Offset;
            DKName = item.RefDK;
        }

        [RelayCommand]
        private void ClearInputs()
        {
            // DeviceType goes back to the enum's default value, the same value the field starts
            // with.
            DeviceType = default;
            Type = string.Empty;
            Offset = string.Empty;
            DKName = string.Empty;
        }

        /// <summary>
        /// Hook generated for the Instance property: choosing an instance fills RefSName with its
        /// sName, while setting null leaves the current name.
        /// </summary>
        partial void OnInstanceChanged(clsConfigBeckhoffNet? value)
        {
            if (value is null) return;
            RefSName = value.sName;
        }
        #endregion Privates

        #region Events
        public event EventHandler<IEnumerable<clsConfigBeckhoffBlock>>? InputAccepted;
        public event EventHandler? InputCancelled;

        /// <summary>
        /// Default collection view over _CreatedItems, bound by the dialog's list of created items.
        /// </summary>
        public ICollectionView CreatedItemsView { get; }

        public ICollectionView DeviceTypes { get; }
        #endregion Events
    }
}
