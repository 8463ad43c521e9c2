/*
 * Keeps the IDataKonfigPushService given at construction and exposes it read-only, passing the
 * cache, message service and logger on to the base view model.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.ViewModels
{
    public class HostLogViewModel : DevOpsViewModelCacheBase
    {
        private readonly IDataKonfigPushService _DataKonfigPushService;

        public HostLogViewModel(DevOpsCache cache, IMessageService messageService,
            ILogger logger, IDataKonfigPushService dataKonfigPushService) : base(cache, messageService, logger)
        {
            _DataKonfigPushService = dataKonfigPushService;
        }

        /// <summary>
        /// Getter only, so callers cannot swap the service; it returns whatever the constructor
        /// stored, including null, since no check is made.
        /// </summary>
        public IDataKonfigPushService DataKonfigPushService
        {
            get
            {
                return _DataKonfigPushService;
            }
        }
    }
}
