using PelroVan.WPF.MacroEditorV2.ViewModels;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    /// <summary>
    /// Provides a public interface for a view where the underlaying <see cref="IActivePagesViewModel"/> is accessible.
    /// This is necessary because this information is required to register some message recipients.
    /// </summary>
    public interface IActivePagesView
    {
        /// <summary>
        /// Gives the view model that message recipients are registered against.
        /// </summary>
        IActivePagesViewModel ViewModel { get; }
    }
}
