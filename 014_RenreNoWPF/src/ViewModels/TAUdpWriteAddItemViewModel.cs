/*
 * Collects the fields of one UDP write entry in a dialog, validates them, and hands the finished
 * clsConfigUDPCMI to listeners on InputAccepted, or signals InputCancelled. Save requires an IP
 * that matches a dotted four-group pattern and a non-blank reference name. It looks that name up
 * in the cache's data-configuration dictionary and builds an active write item from the bound
 * fields. The value-type choices are every value of the CMIvalueType enum, exposed as a collection
 * view for binding.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.ViewModels
{
    public partial class TAUdpWriteAddItemViewModel : DevOpsViewModelCacheBase,
        IDialogViewModel<clsConfigUDPCMI>
    {
        private readonly List<clsConfigUDPCMI.CMIvalueType> _ValueTypes = Enum.GetValues<clsConfigUDPCMI.CMIvalueType>().ToList();

        [ObservableProperty]
        private clsConfigUDPCMI.CMIvalueType _AnalogueDigital = clsConfigUDPCMI.CMIvalueType.analog;

        [ObservableProperty]
        private double _Multiplier = 1.0;

        /// <summary>
        /// This default does not match the IP pattern, so Save refuses it until it is edited.
        /// </summary>
        [ObservableProperty]
        private string _IpAdress = "192.168...";

        [ObservableProperty]
        private int _Node = 1;
        
        [ObservableProperty]
        private byte _Pdo;

        [ObservableProperty]
        private string _RefSName = string.Empty;
        /// <summary>
        /// Filled by the dictionary lookup in Save; it stays null when no entry matches the
        /// reference name.
        /// </summary>
        private clsDataKonfig? _RealDkRef = null;

        [ObservableProperty]
        private int _Raw;

        [ObservableProperty]
        private double _RawValue;
        public TAUdpWriteAddItemViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
        {
            ValueTypesList = CollectionViewSource.GetDefaultView(_ValueTypes);
        }
        public event EventHandler<clsConfigUDPCMI>? InputAccepted;
        public event EventHandler? InputCancelled;
        public ICollectionView ValueTypesList { get; set; }

        [RelayCommand]
        private void Save()
        {
            string ipA = IpAdress.Trim();
            if ( string.IsNullOrWhiteSpace(ipA) == true || CheckValidIP(ipA) == false)
            {
                // A validation failure shows a toast and returns without raising either event.
                _MessageService.SendToastMessage("IP needs to be set and valid");
                return;
            }
            var refSname = RefSName.Trim();
            if (string.IsNullOrWhiteSpace(refSname) == true )
            {
                _MessageService.SendToastMessage("Ref-sName needs to be set and valid");
                return;
            }
         
            {
                ((IDictionary<string, clsDataKonfig>)_Cache.NewDKCacheDictionary).TryGetValue(refSname, out _RealDkRef);
            }

            // aktiv is always 1 and ReadOrWrite always write here. Node is narrowed to byte, so in
            // an unchecked context 256 becomes 0.
            clsConfigUDPCMI item = new clsConfigUDPCMI
            { 
                aktiv = 1,
                analogdigital = AnalogueDigital,
                DataKonfig = _RealDkRef,
                Faktor = Multiplier,
                ipadresse = ipA,
                knoten = (byte)Node,
                pdo = this.Pdo,
                ReadOrWrite = clsConfigUDPCMI.CMIReadWrite.write,
                refSName = refSname,
                raw = Raw,
                raw_value = RawValue,
            };
            InputAccepted?.Invoke(this, item);
        }

        [RelayCommand]
        private void Cancel()
        {
            InputCancelled?.Invoke(this, EventArgs.Empty);
        }

        private static bool CheckValidIP(string ip)
        {
            if (string.IsNullOrWhiteSpace(ip))
                return false;
            return IPv4Regex().IsMatch(ip);
        }
        [GeneratedRegex(@"^(?:[0-9]{1,3}\.){3}[0-9]{1,3}$")]
        private static partial Regex IPv4Regex();

    }
}
