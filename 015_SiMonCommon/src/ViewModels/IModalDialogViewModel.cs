using SiMon_Common.Interfaces;

namespace SiMon_Common.ViewModels
{
    /// <summary>
    /// Interface for modal dialog view models.
    /// </summary>
    public interface IModalDialogViewModel : IDialogViewModel
    {
        /// <summary>
        /// Orders a navigating back to the previewsly opened view.
        /// </summary>
        void NavigateBack(object? payload = null);
    }
}
