/*
 * Shares the editor's available datakonfigs, macro templates, listed pages and unlisted pages as
 * observable collections, together with a messenger. Each collection has two methods: one that
 * takes a new collection and by default sends an update message, and one that only sends the
 * notification, with a flag saying whether the collection itself was updated.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Collections.ObjectModel;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public interface IMacroEditorCacheService
    {
        IMessenger Messenger { get; }

        ObservableCollection<clsDataKonfig> AvailableDataKonfigs { get; }
        ObservableCollection<clsMacroVorlage> AvailableMacroTemplates { get; }
        ObservableCollection<EditorPage> AvailablePages { get; }
        ObservableCollection<EditorPage> UnlistedPages { get; }

        /// <summary>
        /// Sends out a notification that the AvailableDataKonfigs-collection has changed
        /// </summary>
        void SendAvailableDataKonfigsUpdateNotification(bool collectionWasUpdated = false);
        void SendAvailableMacroTemplatesUpdateNotification(bool collectionWasUpdated = false);
        void SendAvailablePagesUpdateNotification(bool collectionWasUpdated = false);
        void SendUnlistedPagesUpdateNotification(bool collectionWasUpdated = false);

        /// <summary>
        /// sendUpdateMessage, true by default, decides whether the matching update notification is
        /// sent after the update.
        /// </summary>
        void UpdateAvailableDataKonfigs(ObservableCollection<clsDataKonfig> datakonfigs, bool sendUpdateMessage = true);
        void UpdateAvailableMacroTemplates(ObservableCollection<clsMacroVorlage> templates, bool sendUpdateMessage = true);
        void UpdateAvailablePages(ObservableCollection<EditorPage> pages, bool sendUpdateMessage = true);
        void UpdateUnlistedPages(ObservableCollection<EditorPage> pages, bool sendUpdateMessage = true);
    }
}
