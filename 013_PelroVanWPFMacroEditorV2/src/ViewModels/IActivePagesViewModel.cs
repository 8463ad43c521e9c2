/*
 * Contract for the active pages list: an observable collection of page wrappers, per-page commands
 * and activity reporting, plus handling of page highlight and add-page messages.
 */
using System.Collections.ObjectModel;
using System.Windows.Controls;

using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;

using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IActivePagesViewModel : IRecipient<HighlightPageMessage>, IRecipient<AddPageToActivePagesMessage>
    {
        ObservableCollection<EditorPageWrapper> ActivePages { get; }

        /// <summary>
        /// Each command takes the EditorPageWrapper it acts on as its parameter.
        /// </summary>
        IRelayCommand<EditorPageWrapper> OpenPagePropertiesCommand { get; }

        IRelayCommand<EditorPageWrapper> ClearPageCommand { get; }

        IRelayCommand<EditorPageWrapper> ClosePageCommand { get; }

        IRelayCommand<EditorPageWrapper> ExportPageCommand { get; }

        /// <summary>
        /// Priority defaults to MessagePriority.Default when only the text is given.
        /// </summary>
        void SendActivity(string text,
            MessagePriority priority = MessagePriority.Default);
    }
}
