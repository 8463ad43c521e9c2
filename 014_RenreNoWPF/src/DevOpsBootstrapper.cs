using Microsoft.Extensions.DependencyInjection;
using RenreNo.WPF.Services;
using RenreNo.WPF.ViewModels;

namespace RenreNo.WPF;

/// <summary>
/// The bootstrapper of the configuration tool: the main view of a host connection gets the
/// editors' view models (ViewModelRegisterService) and the main view model hosting them.
/// </summary>
internal class DevOpsBootstrapper() : Bootstrapper("RenreNo")
{
    protected override void RegisterMainViewCustomLocalServices(IServiceCollection collection)
    {
        // the shared services of Bootstrapper are all the main view needs
    }

    protected override void RegisterMainViewViewModels(IServiceCollection collection)
    {
        var register = new ViewModelRegisterService(collection);
        register.RegisterViewModels();
        collection.AddSingleton<MainViewModel>();
    }

    protected override void RegisterMainViewViews(IServiceCollection collection)
    {
        // the views are built by the main window around the view models; nothing to register
    }
}
