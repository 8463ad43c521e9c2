/*
 * Gives the view the BACnet property and transport collections from the shared DevOps cache; both
 * start empty until LoadConfiguration assigns the cache's collections to the bindable properties.
 */
namespace RenreNo.WPF.ViewModels.IO
{
    public partial class BACNetViewModel : DevOpsViewModelCacheBase
    {
        [ObservableProperty] private ObservableCollection<clsBACnetProperty> _BACnetProperties = new ObservableCollection<clsBACnetProperty>();
        [ObservableProperty] private ObservableCollection<clsBACnetTransport> _BACnetTransports = new ObservableCollection<clsBACnetTransport>();

        /// <summary>
        /// Kept alongside the cache passed to the base; LoadConfiguration reads the collections
        /// through this field.
        /// </summary>
        private RenreNo.WPF.Models.DevOpsCache _cache;
        RenreNo.WPF.Interfaces.Services.IMessageService _messageService;

        public BACNetViewModel( RenreNo.WPF.Models.DevOpsCache cache, RenreNo.WPF.Interfaces.Services.IMessageService messageService, SiMon_Classes.ILogger logger ) : base( cache, messageService , logger )
        {
            _cache = cache;
            _messageService = messageService;
        }

        public void LoadConfiguration()
        {
            // Assigning through the generated properties raises change notifications, so the bound
            // lists refresh.
            BACnetProperties = _cache.ConfigBACnetProperty_Collect;
            BACnetTransports = _cache.ConfigBACnetTransport_Collect;
        }
    }
}
