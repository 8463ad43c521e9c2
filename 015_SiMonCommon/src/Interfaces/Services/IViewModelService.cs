using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.ViewModels;

namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// Interface for services related to providing view model instances.
    /// </summary>
    public interface IViewModelService
    {
        /// <summary>
        /// Returns an instance of the given view model type.T must be defined in IoC.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        T GetInstance<T>() where T : IViewModel;

        /// <summary>
        /// Returns an instance of the given view model type. T must be defined in IoC.
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        IViewModel GetInstance(Type type);
    }
}
