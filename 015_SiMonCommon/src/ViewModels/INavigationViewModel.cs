using CommunityToolkit.Mvvm.Input;

namespace SiMon_Common.ViewModels
{
    /// <summary>
    /// Interface for a viewmodel that can navigate to other viewmodels.
    /// </summary>
    public interface INavigationViewModel : IViewModel
    {
        /// <summary>
        /// Takes the target view model type to switch to. It is nullable, so views must allow for
        /// it being absent.
        /// </summary>
        IRelayCommand<Type>? SwitchViewModelCommand { get; }
    }
}
