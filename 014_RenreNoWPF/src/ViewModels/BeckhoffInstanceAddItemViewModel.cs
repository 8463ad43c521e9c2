/*
 * Collects the settings for a new Beckhoff network instance in a dialog and returns them as a
 * clsConfigBeckhoffNet through InputAccepted, or signals InputCancelled. Save trims the
 * identifier, rejects a blank one, and rejects one that already appears in
 * Cache.ConfigBeckhoff_Collect, showing a toast message in either case. Only after both checks
 * pass does it copy the bound properties into a new config object.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System;
using System.Linq;

namespace RenreNo.WPF.ViewModels;

public partial class BeckhoffInstanceAddItemViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) : DevOpsViewModelCacheBase(cache, messageService, logger), IDialogViewModel<clsConfigBeckhoffNet>
{
    #region Property

    /// <summary>
    /// Saved as Aktiv, with true becoming 1 and false becoming 0.
    /// </summary>
    [ObservableProperty]
    private bool _IsActive = true;

    [ObservableProperty]
    private string _SName = string.Empty;

    [ObservableProperty]
    private string _NetID = string.Empty;

    [ObservableProperty]
    private int _ReadPort = 301;


    [ObservableProperty]
    private int _ReadCycle = 0;

    /// <summary>
    /// Offsets and groups stay strings and are copied unchanged into ReadOfs, ReadGrp, WriteOfs and
    /// WriteGrp.
    /// </summary>
    [ObservableProperty]
    private string _ReadOffset = "1";

    [ObservableProperty]
    private string _ReadGroup = "1";


    [ObservableProperty]
    private int _WritePort = 301;

    [ObservableProperty]
    private int _WriteCycle = 0;

    [ObservableProperty]
    private string _WriteOffset = "1";

    [ObservableProperty]
    private string _WriteGroup = "1";


    [ObservableProperty]
    private int _Interval = 0;




    #endregion Property


    #region IDialogViewModel
    public event EventHandler<clsConfigBeckhoffNet>? InputAccepted;
    public event EventHandler? InputCancelled;

    #endregion IDialogViewModel




    #region Command

    [RelayCommand]
    private void Save()
    {
        // validation
        string? sname = SName?.Trim();
        if (string.IsNullOrWhiteSpace(sname))
        {
            _MessageService.SendToastMessage("Identifier needs to be set and valid");
            return;
        }

        // string.Equals is an exact, case-sensitive match, so "Plc1" and "plc1" count as different
        // identifiers.
        clsConfigBeckhoffNet? check = Cache.ConfigBeckhoff_Collect
            .FirstOrDefault(x => x.sName.Equals(sname));
        if (check is not null)
        {
            _MessageService.SendToastMessage($"An beckhoff instance with the identifier already exists");
            return;
        }

        clsConfigBeckhoffNet result = new()
        {
            Aktiv = IsActive ? 1 : 0,
            sName = SName,
            BeckhoffNetId = NetID,
            interval = Interval,

            ReadPort = ReadPort,
            ReadOfs = ReadOffset,
            ReadCycle = ReadCycle,
            ReadGrp = ReadGroup,

            WritePort = WritePort,
            WriteOfs = WriteOffset,
            WriteCycle = WriteCycle,
            WriteGrp = WriteGroup

        };

        
        // The dialog does not add result to the cache; it only passes it to InputAccepted
        // subscribers.
        InputAccepted?.Invoke(this, result);
    }

    [RelayCommand]
    private void Cancel()
    {
        InputCancelled?.Invoke(this, EventArgs.Empty);
    }

    [RelayCommand]
    private void CreateRandomIdentifier()
    {
        // This takes the first eight hex digits of a GUID, for example "3f2a9c1b". Uniqueness is
        // not checked here, so Save's duplicate check still applies.
        string name = Guid.NewGuid().ToString().Substring(0, 8);
        SName = name;
    }



    #endregion Command
}
