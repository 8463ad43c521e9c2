/*
 * Keeps the editor's shared lists of pages, unlisted pages, macro templates and data
 * configurations, and announces changes to them through the CommunityToolkit messenger. Each
 * Update method swaps in a new collection and, unless told not to, sends the matching message with
 * CollectionWasUpdated set to true. The Send methods can also be called on their own, and then the
 * flag defaults to false.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Collections.ObjectModel;

namespace PelroVan.WPF.MacroEditorV2.Services;

public class MacroEditorCacheService : IMacroEditorCacheService
{
    /// <summary>
    /// Each collection starts empty rather than null, and only the Update methods replace it. Code
    /// still holding an old reference keeps seeing the old collection after a replacement, so it
    /// has to react to the update message to pick up the new one.
    /// </summary>
    public ObservableCollection<EditorPage> AvailablePages { get; private set; } = [];
    public ObservableCollection<EditorPage> UnlistedPages { get; private set; } = [];
    public ObservableCollection<clsMacroVorlage> AvailableMacroTemplates { get; private set; } = [];
    public ObservableCollection<clsDataKonfig> AvailableDataKonfigs { get; private set; } = [];

    public MacroEditorCacheService(IMessenger messenger)
    {
        Messenger = messenger;
    }

    public IMessenger Messenger { get; }

    /// <summary>
    /// The given collection is stored by reference, not copied, so later edits made through the
    /// caller's reference show up here. Passing false replaces the collection silently, and the
    /// caller can notify later with SendAvailablePagesUpdateNotification.
    /// </summary>
    public void UpdateAvailablePages(ObservableCollection<EditorPage> pages, bool sendUpdateMessage = true)
    {
        AvailablePages = pages;
        if (sendUpdateMessage)
            SendAvailablePagesUpdateNotification(true);
    }
    public void UpdateUnlistedPages
(ObservableCollection<EditorPage> pages, bool sendUpdateMessage = true)
    {
        UnlistedPages = pages;
        if (sendUpdateMessage)
            SendUnlistedPagesUpdateNotification(true);
    }
    public void UpdateAvailableMacroTemplates(ObservableCollection<clsMacroVorlage> templates, bool sendUpdateMessage = true)
    {
        AvailableMacroTemplates = templates;
        if (sendUpdateMessage)
            SendAvailableMacroTemplatesUpdateNotification(true);
    }
    public void UpdateAvailableDataKonfigs(ObservableCollection<clsDataKonfig> datakonfigs, bool sendUpdateMessage = true)
    {
        AvailableDataKonfigs = datakonfigs;
        if (sendUpdateMessage)
            SendAvailableDataKonfigsUpdateNotification(true);
    }
    /// <summary>
    /// Messenger.Send delivers the message synchronously to the recipients registered for this
    /// message type. The default of false marks a notification in which the collection reference
    /// was not replaced.
    /// </summary>
    public void SendAvailablePagesUpdateNotification(bool collectionWasUpdated = false)
    {
        Messenger.Send(new AvailablePagesUpdatedMessage(collectionWasUpdated));
    }
    public void SendUnlistedPagesUpdateNotification(bool collectionWasUpdated = false)
    {
        Messenger.Send(new UnlistedPagesUpdatedMessage(collectionWasUpdated));
    }
    public void SendAvailableMacroTemplatesUpdateNotification(bool collectionWasUpdated = false)
    {
        Messenger.Send(new AvailableMacroTemplatesUpdatedMessage(collectionWasUpdated));
    }
    public void SendAvailableDataKonfigsUpdateNotification(bool collectionWasUpdated = false)
    {
        Messenger.Send(new AvailableDataKonfigsUpdatedMessage(collectionWasUpdated));
    }

}
/// <summary>
/// These messages carry only the replaced-or-not flag and no data, so a receiver has to read the
/// collection itself from the cache service.
/// </summary>
public record AvailablePagesUpdatedMessage(bool CollectionWasUpdated = false);
public record UnlistedPagesUpdatedMessage(bool CollectionWasUpdated = false);
public record AvailableMacroTemplatesUpdatedMessage(bool CollectionWasUpdated = false);
public record AvailableDataKonfigsUpdatedMessage(bool CollectionWasUpdated = false);
