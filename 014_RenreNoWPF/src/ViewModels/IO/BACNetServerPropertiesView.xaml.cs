/*
 * Hands the view the BACnet server property collection held by the shared DevOps cache; the
 * collection starts empty and is replaced by the cache's one when LoadConfiguration runs.
 */
namespace RenreNo.WPF.ViewModels.IO
{
    public partial class BACNetServerPropertiesViewModel( RenreNo.WPF.Models.DevOpsCache cache, RenreNo.WPF.Interfaces.Services.IMessageService messageService, SiMon_Classes.ILogger logger ) : DevOpsViewModelCacheBase( cache, messageService, logger )
    {
        [ObservableProperty]
        private ObservableCollection<clsBACnetServerProperty> _BACnetServerProperties = new ObservableCollection<clsBACnetServerProperty>( );

        public void LoadConfiguration()
        {
            BACnetServerProperties = _Cache.ConfigBACnetServerProperty_Collect;
        }
    }
}
