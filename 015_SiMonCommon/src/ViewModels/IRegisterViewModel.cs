using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.ViewModels
{
    /// <summary>
    /// View model that registers itself with dependency injection, using the ServiceLifetime it
    /// reports from RegisterLifetime.
    /// </summary>
    public interface IRegisterViewModel : IViewModel
    {
        /// <summary>
        /// Registers the view model.
        /// </summary>
        bool Register();

        /// <summary>
        /// Describes the service lifetime for the registered view model.
        /// </summary>
        /// <returns></returns>
        ServiceLifetime RegisterLifetime();
    }
}
