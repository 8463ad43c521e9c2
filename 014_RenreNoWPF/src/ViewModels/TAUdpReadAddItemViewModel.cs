/*
 * Collects the fields for a new CMI UDP read configuration in a dialog and hands the finished item
 * back through events. Save validates the IP address and Ref-sName, then looks up the matching
 * data configuration in the cache. It then builds a clsConfigUDPCMI marked active and read and
 * raises InputAccepted. Cancel raises InputCancelled. Invalid input only shows a toast and raises
 * neither event.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.ComponentModel;
using System.Text.RegularExpressions;
using System.Windows.Data;

namespace RenreNo.WPF.ViewModels;

public partial class TAUdpReadAddItemViewModel : DevOpsViewModelCacheBase, IDialogViewModel<clsConfigUDPCMI>
{
    public event EventHandler<clsConfigUDPCMI>? InputAccepted;
    public event EventHandler? InputCancelled;

    #region Fields
    /// <summary>
    /// Every value of CMIvalueType, exposed to the view through ValueTypesList.
    /// </summary>
    private readonly List<clsConfigUDPCMI.CMIvalueType> _ValueTypes = Enum.GetValues<clsConfigUDPCMI.CMIvalueType>().ToList();
    clsDataKonfig? _RealDkRef = null;

    #region Properties
    [ObservableProperty]
    private clsConfigUDPCMI.CMIvalueType _AnalogueDigital = clsConfigUDPCMI.CMIvalueType.analog;
    [ObservableProperty]
    private double _Multiplier = 1.0D;

    [ObservableProperty]
    private byte _Pdo;

    /// <summary>
    /// This default text fails the IP check, so Save refuses it until a full address is entered.
    /// </summary>
    [ObservableProperty]
    private string _IpAdress = "192.168...";
    [ObservableProperty]
    private int _Node = 1;

    public ICollectionView ValueTypesList { get; set; }

    [ObservableProperty]
    private string _RefSName = string.Empty;
    #endregion Properties
    #endregion Fields

    #region Constructors
    public TAUdpReadAddItemViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger)
        : base(cache, messageService, logger)
    {
        ValueTypesList = CollectionViewSource.GetDefaultView(_ValueTypes);
    }
    #endregion Constructors

    #region Commands
    [RelayCommand]
    private void Save()
    {
        // Whitespace is trimmed before validation, and the trimmed text is what gets stored in the
        // item.
        string ip = IpAdress.Trim();
        if (string.IsNullOrWhiteSpace(ip) || !CheckValidIP(ip))
        {
            _MessageService.SendToastMessage("IP needs to be set and valid");
            return;
        }

        string refSName = RefSName.Trim();
        if (string.IsNullOrWhiteSpace(refSName))
        {
            _MessageService.SendToastMessage("Ref-sName needs to be set and valid");
            return;
        }

        // The lookup result is not checked: the item is built whether or not refSName has an
        // entry, and DataKonfig takes whatever the lookup leaves in _RealDkRef.
        _Cache.NewDKCacheDictionary.TryGetValue(refSName, out _RealDkRef);

        clsConfigUDPCMI item = new()
        {
            aktiv = 1,
            analogdigital = AnalogueDigital,
            DataKonfig = _RealDkRef,
            Faktor = Multiplier,
            ipadresse = ip,
            knoten = (byte)Node,
            pdo = Pdo,
            ReadOrWrite = clsConfigUDPCMI.CMIReadWrite.read,
            refSName = refSName
        };

        // The listener receives the finished item and decides what to do with it.
        InputAccepted?.Invoke(this, item);
    }
    [RelayCommand]
    private void Cancel()
    {
        InputCancelled?.Invoke(this, EventArgs.Empty);
    }
    #endregion Commands 

    #region Functions
    private static bool CheckValidIP(string ip)
    {
        if (string.IsNullOrWhiteSpace(ip))
            return false;

        return IPv4Regex().IsMatch(ip);
    }
    [GeneratedRegex(@"^(?:[0-9]{1,3}\.){3}[0-9]{1,3}$")]
    private static partial Regex IPv4Regex();
    #endregion Functions
}
