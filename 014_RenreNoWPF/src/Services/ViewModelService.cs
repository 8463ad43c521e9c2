/*
 * Holds the application-wide active view model and the view model and schema type lists filled by
 * ViewModelRegisterService.
 */
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.ViewModels;
using System.Diagnostics;

namespace RenreNo.WPF.Services;

public class ViewModelService : IViewModelService
{
    private DevOpsViewModelBase? _ActiveViewModel;
    public DevOpsViewModelBase? ActiveViewModel
    {
        get => _ActiveViewModel;
        set
        {
            _ActiveViewModel = value;
            // Every assignment is traced, including null, which logs an empty type.
            Trace.TraceInformation($"Active viewmodel is now type {value?.GetType()}");
        }
    }
    
    public List<Type> ViewModelTypes { get; set; } = [];

    public List<Type> SchemaTypes { get; set; } = [];
}
