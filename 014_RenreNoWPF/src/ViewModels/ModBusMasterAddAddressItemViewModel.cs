/*
 * View model for a dialog that builds Modbus read or write address items from bound input fields
 * and collects them into a list. CreateItem first checks the reference name against the cache's
 * master configurations. It then builds a read or write item according to AddressType, appends it
 * to _CreatedItems and resets the inputs. AcceptResults rejects duplicate identifiers, both within
 * that list and against the Master's existing addresses of the current AddressType, before raising
 * InputAccepted with the list. _CreatedItems is a plain List behind CreatedItemsView, so every
 * change to it is followed by a Refresh for the bound list view to update.
 */
namespace RenreNo.WPF.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;
    using System.Threading.Tasks;

    using CommunityToolkit.Mvvm.ComponentModel;
    using CommunityToolkit.Mvvm.Input;

    using PelroVan.WPF;
    using SiMon_Classes;
    using RenreNo.WPF.Interfaces.Services;
    using RenreNo.WPF.Models;


    public partial class ModBusMasterAddAddressItemViewModel : DevOpsViewModelCacheBase, IDialogView<IEnumerable<clsConfigNModbusItem>>
    {
        // Fields
        private readonly List<ModbusDataFormat> _DataFormats = [.. Enum.GetValues<ModbusDataFormat>()];
        /// <summary>
        /// Each list holds every defined value of its enum and backs one of the selection
        /// collection views below.
        /// </summary>
        private readonly List<ModbusDataType> _DataTypes = [.. Enum.GetValues<ModbusDataType>()];
        private readonly List<ModbusFunctionType> _FunctionTypes = [.. Enum.GetValues<ModbusFunctionType>()];
        /// <summary>
        /// Items built during the current dialog session; cleared on navigation and handed as-is to
        /// InputAccepted.
        /// </summary>
        private readonly List<clsConfigNModbusItem> _CreatedItems = [];

        // Observable properties
        [ObservableProperty]
        private clsConfigNModbusItem? _SelectedCreatedItem;

        /// <summary>
        /// Selects whether CreateItem builds a read or a write address, and which of the master's
        /// lists is used for the duplicate check at accept time.
        /// </summary>
        [ObservableProperty]
        private Enums.ModbusAddressType _AddressType = Enums.ModbusAddressType.Read;

        /// <summary>
        /// Optional; setting it copies its SName into RefSName, and leaving it null skips the check
        /// against existing master addresses.
        /// </summary>
        [ObservableProperty]
        private clsConfigNModBusMaster? _Master;

        [ObservableProperty]
        private string _RefSName = string.Empty;

        [ObservableProperty]
        private string _DKName = string.Empty;

        [ObservableProperty]
        private ModbusFunctionType _FuncType = ModbusFunctionType.HoldingRegister;

        [ObservableProperty]
        private ModbusDataType _DataType = ModbusDataType.Float;

        [ObservableProperty]
        private ModbusDataFormat _RegDataFormat = default;

        [ObservableProperty]
        private ModbusDataFormat _CrossRegDataFormat = default;

        /// <summary>
        /// ClearInputs resets this to 1, not 0.
        /// </summary>
        [ObservableProperty]
        private int _StartAddress;

        [ObservableProperty]
        private int _NumberOfPoints = 0;

        [ObservableProperty]
        private int _SlaveID = 0;

        [ObservableProperty]
        private double _Divider = 1.0;

        /// <summary>
        /// Only copied into read addresses; ClearInputs resets it to 1000.
        /// </summary>
        [ObservableProperty]
        private int _CyclesInterval;


        // Events
        public event EventHandler<IEnumerable<clsConfigNModbusItem>>? InputAccepted;
        public event EventHandler? InputCancelled;

        // Properties
        /// <summary>
        /// collection view of <see cref="clsConfigNModbusItem"/> data for binding to the list view in the modbus address creation dialog
        /// </summary>
        public ICollectionView CreatedItemsView { get; }

        /// <summary>
        /// Collection view of <see cref="ModbusDataFormat"/> for the modbus address creation dialog
        /// </summary>
        public ICollectionView ModBusDataFormats { get; }

        /// <summary>
        /// Collection view of <see cref="ModbusDataType"/> for the modbus address creation dialog
        /// </summary>
        public ICollectionView ModBusDataTypes { get; }

        /// <summary>
        /// collection view of <see cref="ModbusFunctionType"/> for the modbus address creation dialog
        /// </summary>
        public ICollectionView ModBusFunctionTypes { get; }


        // Constructor
        public ModBusMasterAddAddressItemViewModel(
            DevOpsCache cache, IMessageService messageService, ILogger logger)
            : base(cache, messageService, logger)
        {
            // Default views over lists that raise no change notifications, so callers must Refresh
            // after mutating the backing list.
            CreatedItemsView = System.Windows.Data.CollectionViewSource.GetDefaultView(_CreatedItems);
            ModBusDataFormats = System.Windows.Data.CollectionViewSource.GetDefaultView(_DataFormats);
            ModBusDataTypes = System.Windows.Data.CollectionViewSource.GetDefaultView(_DataTypes);
            ModBusFunctionTypes = System.Windows.Data.CollectionViewSource.GetDefaultView(_FunctionTypes);
            // Puts every input except RefSName at its default so the dialog opens with a
            // consistent form.
            ClearInputs();
        }

        // Methods
        /// <summary>
        /// Clears the previously created items when the dialog is navigated to
        /// </summary>
        /// <param name="payload">navigation payload passed to the base view model</param>
        public override void OnNavigation(object? payload)
        {
            base.OnNavigation(payload);
            // Reopening the dialog starts with an empty result list instead of items from an
            // earlier session.
            _CreatedItems.Clear();
            CreatedItemsView.Refresh();
        }

        [RelayCommand]
        private async Task CreateItemAndContinue()
        {
            // Passing false keeps the dialog open after a successful add; the refresh then shows
            // the new item.
            await CreateItem(false);
            CreatedItemsView.Refresh();
        }

        [RelayCommand]
        private async Task FillValuesBasedOnSelectedItem()
        {
            // Copies the selected item's values back into the inputs so a similar address can be
            // made by editing them; does nothing without a selection.
            var item = SelectedCreatedItem;
            if (item == null)
                return;

            SetInputs(item);
            await Task.CompletedTask;
        }

        [RelayCommand]
        private async Task RemoveSelectedItem()
        {
            var item = SelectedCreatedItem;
            if (item == null)
                return;

            // Removal is by reference, and the selection is cleared because the removed item is no
            // longer in the view.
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

        private async Task CreateItem(bool finishOnSuccess = true)
        {
            // Validation order is a non-blank name first, then a master configuration whose SName
            // matches case-insensitively, so "plc1" finds "PLC1".
            var referenceName = RefSName;
            if (string.IsNullOrWhiteSpace(referenceName))
            {
                await _MessageService.SendToastMessage("Reference name needs to be set and valid");
                return;
            }

            var doesReferenceConfigExist = _Cache.ConfigNModBusMaster_Collect
                .FirstOrDefault(x => x.SName.Equals(referenceName, StringComparison.InvariantCultureIgnoreCase));

            if (doesReferenceConfigExist == null)
            {
                await _MessageService.SendToastMessage("Reference configuration '" + referenceName + "' for address does not exist");
                return;
            }

            // The cast on the first arm gives the switch a common nullable type so the write arm
            // and the null fallback both fit.
            var item = AddressType switch
            {
                Enums.ModbusAddressType.Read => (clsConfigNModbusItem?)CreateReadAddress(referenceName),
                Enums.ModbusAddressType.Write => CreateWriteAddress(referenceName),
                _ => null
            };

            if (item == null)
            {
                await _MessageService.SendToastMessage("Failed to create item");
                return;
            }

            _CreatedItems.Add(item);
            // ClearInputs resets AddressType to Read, so it is saved and restored to let several
            // write addresses be added in a row.
            var addressType = AddressType;
            ClearInputs();
            AddressType = addressType;

            // With true the new item is validated and, if valid, returned immediately through
            // AcceptResults.
            if (finishOnSuccess)
            {
                AcceptResults();
            }

        }

        [RelayCommand]
        private void AcceptResults()
        {
            // The toast task is not awaited because this method is synchronous.
            if (_CreatedItems.Count == 0)
            {
                _MessageService.SendToastMessage("No items created. Add items first.");
            }
            else
            {
                // InputAccepted is raised only when both duplicate checks pass, and receives the
                // live list rather than a copy.
                if (!CheckIfCreatedItemsAreOk())
                    return;

                InputAccepted?.Invoke(this, _CreatedItems);
            }
        }

        private bool CheckIfCreatedItemsAreOk()
        {
            #region check for duplicate identifiers within the created items
            // Identifiers are lower-cased so comparison ignores case; two items whose identifiers
            // differ only in case give 2 identifiers but 1 distinct, and are rejected.
            var identifiers = _CreatedItems.Select(x => x.GetIdentifier().ToLower()).ToList();
            var distinctIdentifiers = identifiers.Distinct().ToList();
            if (identifiers.Count != distinctIdentifiers.Count)
            {
                _MessageService.SendToastMessage(
                    "Two or more items share the same identifier (dk-name + start-address). " +
                    "Remove the duplicate entries and try again.");
                return false;
            }
            #endregion

            #region check against master's existing addresses
            // Without a master only the internal duplicate check applies.
            var master = Master;
            if (master == null)
                return true;

            // depending on the address type, get the existing read or write addresses of the master config and compare identifiers
            IEnumerable<clsConfigNModbusItem> existingAddresses = AddressType switch
            {
                Enums.ModbusAddressType.Read => master.ReadAddrs,
                Enums.ModbusAddressType.Write => master.WriteAddrs,
                _ => Array.Empty<clsConfigNModbusItem>()
            };
            // The null test covers master lists that have not been filled.
            if (existingAddresses is null || !existingAddresses.Any())
                return true;

            var existingIdentifiers = existingAddresses.Select(x => x.GetIdentifier().ToLower()).ToList();
            // Intersect yields each shared lower-cased identifier once, and these are listed in
            // the message.
            var duplicates = existingIdentifiers.Intersect(identifiers);

            if (duplicates.Any())
            {
                var duplicatesString = string.Join(", ", duplicates);
                _MessageService.SendToastMessage(
                    "For some of the created items, the master item already contains addresses with the same identifier. The addresses are: " +
                    duplicatesString);
                return false;
            }
            #endregion

            return true;
        }

        /// <summary>
        /// Maps the current inputs onto a new read address; Divider is stored as Faktor and
        /// CyclesInterval as Cyclesinterval.
        /// </summary>
        private clsConfigNModBusReadAddr CreateReadAddress(string name)
        {
            return new clsConfigNModBusReadAddr()
            {
                RefSName = name,
                DKNames = DKName,
                CrossRegDataFormat = CrossRegDataFormat,
                RegDataFormat = RegDataFormat,
                Cyclesinterval = CyclesInterval,
                DataType = DataType,
                Faktor = Divider,
                FuncType = FuncType,
                NumberOfPoints = NumberOfPoints,
                SlaveId = SlaveID,
                StartAddress = StartAddress,
            };
        }

        /// <summary>
        /// Same mapping as the read address except that no cycles interval is set.
        /// </summary>
        private clsConfigNModBusWriteAddr CreateWriteAddress(string name)
        {
            return new clsConfigNModBusWriteAddr()
            {
                RefSName = name,
                DKNames = DKName,
                CrossRegDataFormat = CrossRegDataFormat,
                RegDataFormat = RegDataFormat,
                DataType = DataType,
                Faktor = Divider,
                FuncType = FuncType,
                NumberOfPoints = NumberOfPoints,
                SlaveId = SlaveID,
                StartAddress = StartAddress,
            };
        }

        /// <summary>
        /// Inverse of the create mapping; AddressType is left unchanged, and RefSName is validated
        /// again when the next item is created.
        /// </summary>
        private void SetInputs(clsConfigNModbusItem item)
        {
            RefSName = item.RefSName;
            DKName = item.DKNames;
            FuncType = item.FuncType;
            DataType = item.DataType;
            RegDataFormat = item.RegDataFormat;
            CrossRegDataFormat = item.CrossRegDataFormat;
            StartAddress = item.StartAddress;
            NumberOfPoints = item.NumberOfPoints;
            SlaveID = item.SlaveId;
            Divider = item.Faktor;
            CyclesInterval = item.Cyclesinterval;
        }

        [RelayCommand]
        private void ClearInputs()
        {
            // RefSName is deliberately not reset here, so a reference name taken from Master stays
            // for the following items.
            AddressType = Enums.ModbusAddressType.Read;
            DKName = string.Empty;
            FuncType = ModbusFunctionType.HoldingRegister;
            DataType = ModbusDataType.Float;
            RegDataFormat = default;
            CrossRegDataFormat = default;
            StartAddress = 1;
            NumberOfPoints = 0;
            SlaveID = 0;
            Divider = 1.0;
            CyclesInterval = 1000;
        }

        // Event handling for observable properties
        partial void OnMasterChanged(clsConfigNModBusMaster? value)
        {
            // A null master leaves the current reference name untouched.
            if (value == null)
                return;

            RefSName = value.SName;
        }
    }
}
