/*
 * Empty view model that only forwards the message service and logger to its base class.
 */
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;

namespace RenreNo.WPF.ViewModels
{
    public class ControlNotFoundViewModel : DevOpsViewModelBase
    {
        public ControlNotFoundViewModel(IMessageService messageService, ILogger logger) : base(messageService, logger)
        {
        }
    }
}
