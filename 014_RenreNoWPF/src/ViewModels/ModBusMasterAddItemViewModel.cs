/*
 * Backs a dialog that gathers settings for a new Modbus master entry and returns the built object
 * through events rather than storing it itself. Save checks the identifier against the cache and
 * the optional IP against an IPv4 pattern, then raises InputAccepted with a new
 * clsConfigNModBusMaster. Cancel raises InputCancelled. Any failed check shows a toast and raises
 * neither event.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Data;

namespace RenreNo.WPF.ViewModels
{
    public partial class ModBusMasterAddItemViewModel : DevOpsViewModelCacheBase
        , IDialogViewModel<clsConfigNModBusMaster>
    {
        public ModBusMasterAddItemViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(cache, messageService,logger)
        {
            // Field initializers run before this body, so _DataFormats already holds every
            // ModbusDataFormat value when the default view is created over it.
            ModBusDataFormats = CollectionViewSource.GetDefaultView(_DataFormats);
        }

        #region Properties

        public ICollectionView ModBusDataFormats { get; }
        private readonly List<ModbusDataFormat> _DataFormats = Enum.GetValues<ModbusDataFormat>().ToList();
        [ObservableProperty]
        public partial int SlaveID { get; set; }

        [ObservableProperty]
        public partial int Interval { get; set; } = 1000;
        [ObservableProperty]
        public partial bool IsActive { get; set; } = false;
        [ObservableProperty]
        public partial ModbusDataFormat CrossRegDataFormat { get; set; }
        [ObservableProperty]
        public partial ModbusDataFormat RegDataFormat { get; set; }

        [ObservableProperty]
        public partial string Description { get; set; } = string.Empty;

        [ObservableProperty]
        public partial string SName { get; set; } = string.Empty;

        [ObservableProperty]
        public partial string IP { get; set; } = string.Empty;

        [ObservableProperty]
        public partial int Port { get; set; }
        #endregion
        #region Button Calls

        [RelayCommand]
        private void Save()
        {
            // Checked before Trim, since a null SName would otherwise throw on the next line.
            if(SName is null)
            {
                _MessageService.SendToastMessage("Identifier needs to be set and valid");
                return;
            }
            var sname = SName.Trim();
            if (string.IsNullOrWhiteSpace(sname))
            {
                _MessageService.SendToastMessage("Identifier needs to be set and valid");
                return;
            }
            
            // The comparison is ordinal and case-sensitive, so "Pump" and "pump" count as
            // different identifiers.
            var item = Cache.ConfigNModBusMaster_Collect.FirstOrDefault(x => x.SName.Equals(sname));
            if (item is not null)
            {
                _MessageService.SendToastMessage("A modbus master item with the identifier already exists");
                return;
            }
            // The entry stores the trimmed SName, the same value uniqueness was checked on.
            var newItem = new clsConfigNModBusMaster()
            {
                Bez = Description,
                Interval = Interval,
                Aktiv = IsActive?1:0,
                Port = Port,
                RegDataFormat=RegDataFormat,
                CrossRegDataFormat = CrossRegDataFormat,
                SName = sname,
                SlaveId = SlaveID
            };

            if (!string.IsNullOrWhiteSpace(IP))
            {
                if (!CheckValidIP(IP))
                {
                    _MessageService.SendToastMessage("IP was set, but is not a valid ip");
                    return;
                }
                newItem.IPadresse = IP.ToString();
            }
            else
            {
                newItem.IPadresse = string.Empty;
            }
            
            InputAccepted?.Invoke(this, newItem);
        }
        public event EventHandler<clsConfigNModBusMaster>? InputAccepted;
        [RelayCommand]
        private void Cancel()
        {
            InputCancelled?.Invoke(this, EventArgs.Empty);
        }
        public event EventHandler? InputCancelled;
        [RelayCommand]
        void CreateRandomIdentifier()
        {
            // Takes the first eight hex characters of the GUID, e.g. "3f2a9c1e". Uniqueness is not
            // checked here; Save checks it against the cache.
            var identifier = Guid.NewGuid().ToString().Substring(0, 8);
            SName = identifier;
        }
        #endregion
        #region Helpers
        private static bool CheckValidIP(string ip)
        {
            if (string.IsNullOrWhiteSpace(ip))
                return false;

            return IPv4Regex().IsMatch(ip);
        }

        [GeneratedRegex(@"^(?:(?:25[0-5]|2[0-4][0-9]|1[0-9]{2}|[1-9]?[0-9])\.){3}(?:25[0-5]|2[0-4][0-9]|1[0-9]{2}|[1-9]?[0-9])$")]
        private static partial Regex IPv4Regex();
        #endregion
    }
}
