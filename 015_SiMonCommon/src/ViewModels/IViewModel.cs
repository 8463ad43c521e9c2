using SiMon_Common.Models;

namespace SiMon_Common.ViewModels
{
    /// <summary>
    /// Marker interface for available viewmodels.
    /// </summary>
    public interface IViewModel
    {
        /// <summary>
        /// Get the viewmodel title.
        /// </summary>
        string ViewModelTitle { get; }

        /// <summary>
        /// Determines if the title in the content control should be shown or not.
        /// </summary>
        bool ShowViewModelTitle { get; }

        /// <summary>
        /// Triggers code on navigation. 
        /// </summary>
        /// <param name="payload">Optional payload as data object from the previewsly navigated ViewModel.</param>
        void OnNavigation(object payload);

        /// <summary>
        /// Triggers code on navigation where this viewmodel is loaded. 
        /// </summary>
        /// <param name="payload">Optional payload as data object from the previewsly navigated ViewModel.</param>
        void OnNavigationAfterBackNavigation(object payload);

        /// <summary>
        /// Triggers when when away navigation is done.
        /// </summary>
        void OnAwayNavigation();

        /// <summary>
        /// Returns the ViewModel's specific menu.
        /// </summary>
        /// <returns></returns>
        List<MenuItemData> GetViewModelMenu();
    }
}
