/*
 * Gives the view the SNMP manager collection from the DevOps cache, filled when LoadConfiguration
 * is called, along with a bindable current item.
 */
namespace RenreNo.WPF.ViewModels.IO
{
    public partial class SNMPViewModel : DevOpsViewModelBase
    {
        [ObservableProperty] private clsConfigSNMPManager _CurrentItem;
        [ObservableProperty] private ObservableCollection<clsConfigSNMPManager> _SNMPManagers = new ObservableCollection<clsConfigSNMPManager>();

        private RenreNo.WPF.Models.DevOpsCache _cache;
        RenreNo.WPF.Interfaces.Services.IMessageService _messageService;

        /// <summary>
        /// The base here takes no cache, so the constructor stores it in this class's own field.
        /// </summary>
        public SNMPViewModel(RenreNo.WPF.Models.DevOpsCache cache, RenreNo.WPF.Interfaces.Services.IMessageService messageService, SiMon_Classes.ILogger logger): base( messageService, logger )
        {
            _cache = cache;
            _messageService = messageService;
        }

        public void LoadConfiguration()
        {
            SNMPManagers = _cache.ConfigSNMPManager_Collect;
        }
    }
}
