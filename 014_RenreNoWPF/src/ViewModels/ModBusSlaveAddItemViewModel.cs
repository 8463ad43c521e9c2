/*
 * Collects the settings for a new Modbus slave in a dialog and hands the result to whoever
 * listens. The view fills the bound properties. Save checks the identifier against the cache and
 * raises InputAccepted with a new clsConfigNModbusSlave. Cancel raises InputCancelled, and
 * CreateRandomIdentifier fills SName with a short random value. The view model never adds the item
 * to the cache itself; that is left to the event's receiver.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Windows.Data;

namespace RenreNo.WPF.ViewModels;

public partial class ModBusSlaveAddItemViewModel
    : DevOpsViewModelCacheBase, IDialogViewModel<clsConfigNModbusSlave>, IDialogViewModel
{
    [ObservableProperty]
    bool _IsActive;

    [ObservableProperty]
    ModbusDataFormat _CrossRegDataFormat;

    [ObservableProperty]
    ModbusDataFormat _RegDataFormat;

    /// <summary>
    /// Holds every value of the ModbusDataFormat enum once, in declaration order, as the source for
    /// the ModBusDataFormats view.
    /// </summary>
    private readonly List<ModbusDataFormat> _DataFormats = Enum
        .GetValues<ModbusDataFormat>()
        .ToList();

    [ObservableProperty]
    int _Port;
    [ObservableProperty]
    int _Interval = 1000;

    [ObservableProperty]
    string _Description = string.Empty;
    [ObservableProperty]
    string _SName = string.Empty;
    [ObservableProperty]
    string _UnitIDs = string.Empty;

    public ModBusSlaveAddItemViewModel(
        DevOpsCache cache,
        IMessageService messageService,
        ILogger logger)
        : base(cache, messageService, logger)
    {
        ModBusDataFormats = CollectionViewSource.GetDefaultView(_DataFormats);
    }

    public event EventHandler<clsConfigNModbusSlave>? InputAccepted;
    public event EventHandler? InputCancelled;


    public ICollectionView ModBusDataFormats { get; }
    
    [RelayCommand]
    private void Save()
    {       
        var sname = SName?.Trim();
        
        // This check also catches a null SName, since the null-conditional Trim then yields null;
        // a whitespace-only name becomes empty after Trim and is rejected too.
        if(string.IsNullOrWhiteSpace(sname))
        {
            _MessageService.SendToastMessage("Identifier needs to be set and valid");
            return;
        }

        // string.Equals is ordinal and case-sensitive, so "Slave1" and "slave1" count as different
        // identifiers.
        var existingItem = Cache.ConfigNModBusSlave_Collect.FirstOrDefault(x => x.SName.Equals(sname));

        if(existingItem is not null)
        {
            _MessageService.SendToastMessage("A modbus slave item with the identifier already exists");
            return;
        }

        var newItem = new clsConfigNModbusSlave()
        {
            Bez = Description,
            UnitIDs = UnitIDs,
            Aktiv = IsActive ? 1 : 0,
            Port = Port,
            RegDataFormat = RegDataFormat,
            CrossRegDataFormat = CrossRegDataFormat,
            SName = SName
        };

        // With no subscriber nothing happens; the dialog stays open and the item is discarded.
        InputAccepted?.Invoke(this, newItem);
    }

    [RelayCommand]
    private void Cancel()
    {
        InputCancelled?.Invoke(this, EventArgs.Empty);
    }

    [RelayCommand]
    private void CreateRandomIdentifier()
    {
        // The default Guid string starts with 8 hex digits before the first hyphen, so this yields
        // a value like "3f2504e0".
        var identifier = Guid.NewGuid().ToString().Substring(0, 8);
        SName = identifier;
    }
}
