/*
 * View model with no members of its own; it only hands the cache, message service and logger to
 * DevOpsViewModelCacheBase.
 */
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using SiMon_Classes;

namespace RenreNo.WPF.ViewModels
{
    public class BACNetIPViewModel: DevOpsViewModelCacheBase
    {
        public BACNetIPViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger)
        : base(cache, messageService, logger) 
        {
        }
    }
}
