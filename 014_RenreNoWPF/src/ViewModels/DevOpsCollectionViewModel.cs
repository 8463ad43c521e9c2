/*
 * A generic WPF view-model base that shows a collection of editable items, keeps one of them
 * loaded as CurrentItem, and drives add, paste, remove, revert, rename and save through async
 * commands. Derived classes supply the collection, its content type and the cache operations, and
 * fill in virtual hooks; the base fixes the order of calls, for example LoadItem resets unsaved
 * flags, runs BeforeLoadItemCommand, sets CurrentItem, then SetItemValues and
 * AfterLoadItemCommand. Three busy flags stop a command from re-entering while a dialog is
 * awaited. User prompts go through the message service, and RefreshItemView recomputes HasItems,
 * re-applies the view filter and by default broadcasts an items-saved message. Package-install
 * messages can revert local edits of items the package touched.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using Newtonsoft.Json;
using OneOf;
using SiMon_Classes;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using SiMon_Languages;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

namespace RenreNo.WPF.ViewModels;
public abstract partial class DevOpsCollectionViewModel<T> : DevOpsViewModelCacheBase,
                                                             ICanLoadItem
    where T : IDevOpsChangeable, ISavable
{
    /// <summary>
    /// Recomputed from the collection only in CreateViewSource and RefreshItemView, so it can lag
    /// behind changes made elsewhere until one of them runs.
    /// </summary>
    [ObservableProperty]
    private bool _HasItems;
    /// <summary>
    /// Stays null until something assigns it; while it is null RefreshFilter does nothing.
    /// </summary>
    [ObservableProperty]
    private ICollectionView? _ItemView;

    /// <summary>
    /// With activateFilter set, every change re-runs RefreshFilter; the base class never reads the
    /// text itself, so the view's filter predicate or a RefreshFilter override must use it.
    /// </summary>
    [ObservableProperty]
    private string _FilterText = "";

    /// <summary>
    /// Setting a different value runs the generated OnCurrentItemChanged, which forwards to the
    /// CurrentItemChanged hook.
    /// </summary>
    [ObservableProperty]
    private T? _CurrentItem;

    [ObservableProperty]
    private string _TypeDescription = "";

    /// <summary>
    /// Holds edits not yet saved; read and reverted through SetValueFromContentStorageAndRevert.
    /// </summary>
    protected IUnsavedContentStorage _ContentStorage;
    /// <summary>
    /// True for the whole of LoadItem; CanLoadItemExecute uses it to refuse a second load while one
    /// is in progress.
    /// </summary>
    protected bool _CurrentlyChangingItem = false;
    protected bool _CurrentlyAddingItem = false;

    /// <summary>
    /// Guards RemoveItem against a second removal while the confirmation dialog is open.
    /// </summary>
    private bool _CurrentlyRemovingItem;

    protected DevOpsCollectionViewModel(DevOpsCache cache,
                                        IMessageService messageService,
                                        ILogger logger,
                                        IUnsavedContentStorage contentStorage,
                                        bool activateFilter = true) : base(cache, messageService, logger)
    {
        _ContentStorage = contentStorage;

        if (activateFilter)
        {
            // The generated FilterText setter raises PropertyChanged on this instance, so
            // listening here re-filters on each keystroke without an override.
            base.PropertyChanged += (sender, e) =>
            {
                switch (e.PropertyName)
                {
                    case nameof(FilterText):
                        RefreshFilter();
                        break;
                }
            };
        }
    }

    /// <summary>
    /// GetDefaultView returns the view WPF keeps per collection object, so every control bound to
    /// the same collection shares this sort; sorting is ascending and is added only when a property
    /// name is given.
    /// </summary>
    public ICollectionView CreateViewSource(IEnumerable<T> itemCollection, string orderPropertyName = null!)
    {
        HasItems = itemCollection.Any();
        var result = CollectionViewSource.GetDefaultView(itemCollection);

        if (!string.IsNullOrWhiteSpace(orderPropertyName))
        {
            result.SortDescriptions.Add(new SortDescription(orderPropertyName, ListSortDirection.Ascending));
        }

        return result;
    }

    /// <summary>
    /// Each getter builds a new command on every access; the CanExecute predicates read the busy
    /// flags at the time they are asked.
    /// </summary>
    public IAsyncRelayCommand LoadItemCommand => new AsyncRelayCommand<T>(LoadItem, CanLoadItemExecute);
    public IAsyncRelayCommand SaveItemCommand => new AsyncRelayCommand<T>(SaveItem, CanSaveItemExecute);
    public IAsyncRelayCommand AddNewItemCommand => new AsyncRelayCommand(AddItem, CanAddNewItemExecute);
    public IAsyncRelayCommand RemoveItemCommand => new AsyncRelayCommand<T>(RemoveItem, CanRemoveItemExecute);
    public IAsyncRelayCommand ChangeIdentifierCommand => new AsyncRelayCommand<T>(ChangeIdentifier, CanChangeIdentifierExecute);
    public IAsyncRelayCommand ChangeDescriptionCommand => new AsyncRelayCommand<T>(ChangeDescription, CanChangeDescriptionExecute);
    public IAsyncRelayCommand PasteItemFromClipboardCommand => new AsyncRelayCommand(PasteItemFromClipboard, CanPasteItemFromClipboardExecute);
    public ICommand RefreshFilterCommand => new RelayCommand(RefreshFilter, () => true);

    /// <summary>
    /// Entry point for ICanLoadItem: an item of another type, or null, fails the pattern match and
    /// is ignored.
    /// </summary>
    public async Task Load(IDevOpsChangeable item)
    {
        if (item is not T genericItem)
        {
            return;
        }

        await LoadItem(genericItem);
    }

    protected abstract IEnumerable<T> GetCollection();

    protected abstract SavableContent GetContentType();

    protected virtual bool CanLoadItemExecute(T obj)
    {
        return !_CurrentlyChangingItem;
    }

    /// <summary>
    /// The default argument unloads: CurrentItem is cleared and ClearLoadedItem runs. The finally
    /// block clears _CurrentlyChangingItem even if a hook throws, otherwise the load command would
    /// stay disabled.
    /// </summary>
    protected async Task LoadItem(T obj = default!)
    {
        try
        {
            _CurrentlyChangingItem = true;

            // Runs before CurrentItem changes, so the flags belong to the item being left.
            await ResetUnsavedFlags();

            // The unload path returns before the Before and After hooks, so they only ever see a
            // real item.
            if (obj == null)
            {
                CurrentItem = default;
                ClearLoadedItem();
                return;
            }

            await BeforeLoadItemCommand(obj);

            CurrentItem = obj;

            await SetItemValues(obj);
            await AfterLoadItemCommand(obj);
        }
        finally
        {
            _CurrentlyChangingItem = false;
        }
        await Task.CompletedTask;
    }

    protected virtual void ClearLoadedItem()
    {

    }

    protected virtual async Task BeforeLoadItemCommand(T item)
    {
        await Task.CompletedTask;
    }

    protected virtual async Task AfterLoadItemCommand(T item)
    {
        await Task.CompletedTask;
    }

    protected virtual async Task SetItemValues(T item)
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// object.Equals defers to T's Equals override, or compares references when T has none.
    /// </summary>
    protected bool IsItemLoaded(T item)
    {
        return object.Equals(CurrentItem, item);
    }

    /// <summary>
    /// Loading default first matters: the generated setter ignores a value equal to the current
    /// one, so reloading the same item directly would not raise CurrentItemChanged; clearing first
    /// makes both changes fire and runs ClearLoadedItem.
    /// </summary>
    protected async Task RevertAndReloadItem(T item)
    {
        if (item == null)
        {
            return;
        }

        await RevertItemChanges(item);
        await LoadItem(default!);
        await LoadItem(item);
    }

    private async Task SaveItem(T item)
    {
        await SaveCurrentItem(item);
    }

    protected virtual async Task CurrentItemChanged(T value)
    {
        await Task.CompletedTask;
    }

    protected virtual async Task SaveCurrentItem(T item)
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// Saving is off by default; a derived class must override both this and SaveCurrentItem to
    /// make the save command work.
    /// </summary>
    protected virtual bool CanSaveItemExecute(T item)
    {
        return false;
    }

    protected virtual bool CanAddNewItemExecute()
    {
        return !_CurrentlyAddingItem;
    }

    /// <summary>
    /// The flag is set before the prompt and cleared in finally on every path, including the early
    /// returns for a blank identifier.
    /// </summary>
    protected virtual async Task AddItem()
    {
        try
        {
            if (_CurrentlyAddingItem)
            {
                return;
            }

            _CurrentlyAddingItem = true;

            var identifier = await AskForItemIdentifier();

            if (string.IsNullOrWhiteSpace(identifier))
            {
                return;
            }

            await AddItem(identifier);
        }
        finally
        {
            _CurrentlyAddingItem = false;
        }
    }

    /// <summary>
    /// RefreshItemView also sends the items-saved message for this content type before the new item
    /// is loaded.
    /// </summary>
    protected virtual async Task AddItem(string identifier)
    {
        var newItem = await AddNewItemToCache(identifier);
        RefreshItemView();

        await LoadItem(newItem);
    }

    /// <summary>
    /// The input request yields one of three cases, handled in order: entered text, cancelled,
    /// invalid. An invalid result returns null without a toast, a cancel shows the cancelled toast,
    /// and blank text shows the invalid-identifier toast; the suggestion pre-fills the input box.
    /// </summary>
    protected async Task<string?> AskForItemIdentifier(string suggestion = "")
    {
        string? identifier = null;
        var operationCancelled = false;
        var operationInvalid = false;

        var result = await _MessageService.SendUserInputRequest(
                                                        Resources.please_enter_identifier_for_item,
                                                        Resources.enter_identifier,
                                                        suggestion)
                                                        .ConfigureAwait(true);

        result.Switch(input => { identifier = input; },
                      _ => { operationCancelled = true; },
                      _ => { operationInvalid = true; });

        if (operationInvalid)
        {
            return null;
        }

        if (operationCancelled)
        {
            await _MessageService.SendToastMessage(Resources.operation_cancelled);
            return null;
        }

        if (string.IsNullOrWhiteSpace(identifier))
        {
            await _MessageService.SendToastMessage(Resources.invalid_identifier);
            return null;
        }

        return identifier;
    }

    /// <summary>
    /// The base only rejects null or whitespace; with sendMessage a notification explains why.
    /// </summary>
    protected virtual async Task<bool> IsIdentifierValid(string identifier, bool sendMessage = false)
    {
        var isValid = !string.IsNullOrWhiteSpace(identifier);

        if (!isValid)
        {
            if (sendMessage)
            {
                await _MessageService.SendNotification("Identifier is not valid", "Identifier must not be empty");
            }

            return false;
        }

        return true;
    }

    /// <summary>
    /// Comparison is ordinal and case-insensitive, so "Abc" counts as a duplicate of an existing
    /// "ABC".
    /// </summary>
    protected async Task<bool> CollectionContainsItemWithIdentifier(string identifier, bool sendMessage = false)
    {
        var itemCollection = GetCollection();

        if (itemCollection.Any(x => string.Equals(x.GetIdentifier(), identifier, StringComparison.OrdinalIgnoreCase)))
        {
            if (sendMessage)
            {
                await _MessageService.SendNotification("Item with same identifier already exists", $"An item with the identifier {identifier} already exists");
            }

            return true;
        }

        return false;
    }

    /// <summary>
    /// The string overload creates a new item in the cache, while the item overload inserts an
    /// existing one and reports success, as the paste path needs.
    /// </summary>
    abstract protected Task<T> AddNewItemToCache(string identifier);
    abstract protected Task<bool> AddNewItemToCache(T item);
    abstract protected void RemoveItemFromCache(T item);

    public IAsyncRelayCommand RevertChangesCommand => new AsyncRelayCommand<T>(RevertChanges, CanRevertChangesExecute);

    /// <summary>
    /// Order: the derived class reverts the item's data, unsaved flags are reset, HasUnsavedChanges
    /// is cleared, and the item is then loaded, so it becomes CurrentItem even if another item was
    /// loaded before.
    /// </summary>
    private async Task RevertChanges(T item)
    {
        ISavable? savable = item;

        if (savable == null)
        {
            return;
        }

        await RevertItemChanges(item);
        await ResetUnsavedFlags();

        savable.HasUnsavedChanges = false;

        await LoadItem(item);
    }

    protected virtual async Task RevertItemChanges(T item)
    {
        await Task.CompletedTask;
    }

    protected virtual async Task ResetUnsavedFlags()
    {
        await Task.CompletedTask;
    }

    protected virtual bool CanRevertChangesExecute(T item)
    {
        return false;
    }

    /// <summary>
    /// After the user confirms, the item's edits are reverted (which also loads it), it is removed
    /// from the cache, the view is refreshed and the selection is cleared with LoadItem(). The
    /// finally block releases the guard on every path.
    /// </summary>
    protected async Task RemoveItem(T item)
    {
        if (item == null)
        {
            return;
        }

        try
        {
            if (_CurrentlyRemovingItem)
            {
                return;
            }

            _CurrentlyRemovingItem = true;

            var result = await AskIfItemShouldBeRemoved();

            if (!result)
            {
                return;
            }

            await RevertChanges(item);
            RemoveItemFromCache(item);

            RefreshItemView();

            await LoadItem();
            await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType());
        }
        finally
        {
            _CurrentlyRemovingItem = false;
        }
    }

    protected virtual bool CanRemoveItemExecute(T item)
    {
        return !_CurrentlyRemovingItem;
    }

    /// <summary>
    /// The prompt is pre-filled with the current identifier, or empty text when item is null; the
    /// three input cases are handled like AskForItemIdentifier before the overload is called.
    /// </summary>
    private async Task ChangeIdentifier(T item)
    {
        var identifier = item?.GetIdentifier() ?? "";

        string? inputIdentifier = null;
        var operationCancelled = false;
        var operationInvalid = false;

        var result = await _MessageService.SendUserInputRequest(
                                                        Resources.enter_new_identifier_for_item,
                                                        Resources.enter_identifier,
                                                        identifier)
                                                        .ConfigureAwait(true);

        result.Switch(input => { inputIdentifier = input; },
                      _ => { operationCancelled = true; },
                      _ => { operationInvalid = true; });

        if (operationInvalid)
        {
            return;
        }

        if (operationCancelled)
        {
            await _MessageService.SendToastMessage(Resources.operation_cancelled);
            return;
        }

        if (string.IsNullOrWhiteSpace(inputIdentifier))
        {
            await _MessageService.SendToastMessage(Resources.invalid_identifier);
            return;
        }

        await ChangeIdentifier(item!, inputIdentifier);
    }

    /// <summary>
    /// Does nothing by default; CanChangeIdentifierExecute also returns false, so both must be
    /// overridden.
    /// </summary>
    protected virtual async Task ChangeIdentifier(T item, string newIdentifier)
    {
        await Task.CompletedTask;
    }

    protected virtual bool CanChangeIdentifierExecute(T item)
    {
        return false;
    }

    protected virtual async Task ChangeDescription(T item)
    {
        await Task.CompletedTask;
    }

    protected virtual bool CanChangeDescriptionExecute(T item)
    {
        return false;
    }

    /// <summary>
    /// Every failure case returns the old description rather than null. Only a null input counts as
    /// invalid, so an empty or whitespace description is accepted.
    /// </summary>
    protected async Task<string?> AskUserForNewDescription(string oldDescription)
    {
        string? inputDescription = null;
        var operationCancelled = false;
        var operationInvalid = false;

        var result = await _MessageService.SendUserInputRequest(
                                                        Resources.enter_new_description_for_item,
                                                        Resources.enter_identifier,
                                                        oldDescription)
                                                        .ConfigureAwait(true);

        result.Switch(input => { inputDescription = input; },
                      _ => { operationCancelled = true; },
                      _ => { operationInvalid = true; });

        if (operationInvalid)
        {
            return oldDescription;
        }

        if (operationCancelled)
        {
            await _MessageService.SendToastMessage(Resources.operation_cancelled);
            return oldDescription;
        }

        if (inputDescription == null)
        {
            await _MessageService.SendToastMessage(Resources.invalid_description);
            return oldDescription;
        }

        return inputDescription;
    }

    /// <summary>
    /// Unlike the other prompts this one has no pre-filled value, returns null on every failure,
    /// and its toasts use fixed English text.
    /// </summary>
    protected async Task<string?> AskUserForInput(string message, string title)
    {
        string? inputDescription = null;
        var operationCancelled = false;
        var operationInvalid = false;

        var result = await _MessageService.SendUserInputRequest(
                                                        message,
                                                        title)
                                                        .ConfigureAwait(true);

        result.Switch(input => { inputDescription = input; },
                      _ => { operationCancelled = true; },
                      _ => { operationInvalid = true; });

        if (operationInvalid)
        {
            return null;
        }

        if (operationCancelled)
        {
            await _MessageService.SendToastMessage("Operation cancelled");
            return null;
        }

        if (inputDescription == null)
        {
            await _MessageService.SendToastMessage("Invalid input");
            return null;
        }

        return inputDescription;
    }

    protected virtual bool UpdateCollectionViewAfterImport()
    {
        return false;
    }

    /// <summary>
    /// The base handler always runs first; the view is refreshed only when a derived class opts in
    /// through UpdateCollectionViewAfterImport.
    /// </summary>
    protected override void HandleImportHasFinishedMessage(object recipient, ImportHasFinishedMessage message)
    {
        base.HandleImportHasFinishedMessage(recipient, message);

        if (!UpdateCollectionViewAfterImport())
        {
            return;
        }

        RefreshItemView();
    }

    protected virtual bool UpdateCollectionViewOnPackageInstall()
    {
        return false;
    }

    protected virtual bool UpdateCollectionViewOnPackageUninstall()
    {
        return false;
    }

    protected virtual bool RevertLocalChangesOnPackageInstall()
    {
        return false;
    }

    /// <summary>
    /// Returning null, the default, makes PackageHasRelevantChanges false, so the install handler
    /// stops early for view models that don't override this.
    /// </summary>
    protected virtual List<PMEntryBase>? GetPackageCollection(InstalledPackage package)
    {
        return null;
    }

    /// <summary>
    /// As an async void handler, its exceptions after the first await go to the synchronisation
    /// context rather than back to the sender. It stops on a null message or package, or when the
    /// package has no entries for this view model.
    /// </summary>
    protected override async void HandlePackageHasBeenInstalledMessage(object recipient, PackageHasBeenInstalledMessage message)
    {
        base.HandlePackageHasBeenInstalledMessage(recipient, message);

        if (message == null)
        {
            return;
        }

        var package = message.Package;

        if (package == null)
        {
            return;
        }

        if (!PackageHasRelevantChanges(package))
        {
            return;
        }

        if (RevertLocalChangesOnPackageInstall())
        {
            // The loaded item is matched by identifier against the package entries with an
            // invariant-culture, case-insensitive comparison, then reverted and reloaded so the
            // editor shows the installed data.
            if (CurrentItem is T currentItem && PackageChangesContainCurrentItem(package))
            {
                AddToActivityLog($"[{ViewModelName()}]: Currently loaded item was updated by package install. Reloading the item.", MessagePriority.Default, true);
                await RevertAndReloadItem(currentItem);
            }

            await RevertLocalChangesForPackageItems(package);
        }

        // Runs for every relevant package, whether or not local changes were reverted.
        RefreshItemView();
    }

    protected bool PackageHasRelevantChanges(InstalledPackage package)
    {
        var items = GetPackageCollection(package);

        if (items != null && items.Count > 0)
        {
            return true;
        }

        return false;
    }

    protected bool PackageChangesContainCurrentItem(InstalledPackage package)
    {
        if (CurrentItem is not IDevOpsChangeable changeable)
        {
            return false;
        }

        var currentItemSName = changeable.GetIdentifier();

        var items = GetPackageCollection(package);

        if (items != null && items.Exists(x => string.Equals(x.sname, currentItemSName, StringComparison.InvariantCultureIgnoreCase)))
        {
            return true;
        }

        return false;
    }

    private async Task RevertLocalChangesForPackageItems(InstalledPackage package)
    {
        var items = GetPackageCollection(package);

        if (items == null)
        {
            return;
        }

        var localItems = GetCollection();
        // ToDictionary throws if two local items share an identifier, and lookups here use the
        // default case-sensitive key comparison, unlike PackageChangesContainCurrentItem.
        var localItemDictionary = localItems.ToDictionary(x => x.GetIdentifier(), x => x);

        foreach (var currentItemIdentifier in items.Select(x => x.sname))
        {
            // Package entries with a blank name, and names with no local item, are skipped.
            if (string.IsNullOrWhiteSpace(currentItemIdentifier))
            {
                continue;
            }

            if (!localItemDictionary.TryGetValue(currentItemIdentifier, out var foundItem))
            {
                continue;
            }

            AddToActivityLog($"[{ViewModelName()}]: Item {currentItemIdentifier} was updated by package install. Reverting changes.", MessagePriority.Default, true);
            await RevertItemChanges(foundItem);

            foundItem = default!;
        }
    }

    /// <summary>
    /// Paste is off by default; overriding this enables PasteItemFromClipboardCommand.
    /// </summary>
    virtual protected bool CanPasteItemFromClipboardExecute()
    {
        return false;
    }

    virtual protected void ResetPastedItemValues(T item)
    {

    }

    protected virtual async Task SendItemsHaveBeenSavedMessage()
    {
        await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Unspecified);
    }

    /// <summary>
    /// Flow: deserialise the clipboard, resolve a clash with an existing identifier by asking for a
    /// new one (pre-filled with the clashing name), reset values the derived class wants cleared,
    /// then insert. A failed insert ends silently; on success the user is told, the saved message
    /// is sent and the new item is loaded.
    /// </summary>
    private async Task PasteItemFromClipboard()
    {
        if (TryDeserialisingClipboard(out var item) && item != null)
        {
            var identifier = item.GetIdentifier();
            var itemAlreadyExists = await CollectionContainsItemWithIdentifier(identifier);

            if (itemAlreadyExists)
            {
                string? newIdentifier = await AskForItemIdentifier(identifier);

                if (string.IsNullOrWhiteSpace(newIdentifier))
                {
                    return;
                }

                // AskForItemIdentifier has already rejected blank input, so with the base rule
                // this passes; overrides of IsIdentifierValid can reject it and show their
                // notification.
                var identifierIsValid = await IsIdentifierValid(newIdentifier, true);

                if (identifierIsValid)
                {
                    item.SetIdentifier(newIdentifier);
                }
                else
                {
                    return;
                }
            }

            ResetPastedItemValues(item);
            var insertedSuccessfully = await AddNewItemToCache(item);

            if (insertedSuccessfully)
            {
                await _MessageService.SendToastMessage("Item was successfully pasted");
                await SendItemsHaveBeenSavedMessage();

                RefreshItemView();
                await LoadItem(item);
            }
        }
    }

    /// <summary>
    /// Deserialisation can succeed and still give null, for example for the text "null", so it
    /// returns true and the caller checks the item too. Any exception from the JSON parser yields
    /// false.
    /// </summary>
    private static bool TryDeserialisingClipboard(out T? result)
    {
        result = default;

        if (!Clipboard.ContainsText())
        {
            return false;
        }

        var clipBoardString = Clipboard.GetText();

        if (string.IsNullOrWhiteSpace(clipBoardString))
        {
            return false;
        }

        try
        {
            result = JsonConvert.DeserializeObject<T>(clipBoardString);
            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// With checkModifier set, holding either Ctrl key skips the dialog and counts as Yes. The
    /// dialog focuses the negative button, and both No and Cancel return false.
    /// </summary>
    protected async Task<bool> AskIfItemShouldBeRemoved(bool checkModifier = true)
    {
        var result = YesNoCancelDialogResult.Yes;
        var modifierIsSet = Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl);

        if (!checkModifier || !modifierIsSet)
        {
            var dialogResult = await _MessageService.SendYesNoCancelRequest("Are you sure?", "Do you really want to remove the selected item?", "remove_selected_collection_item", YesNoCancelDialogButtonFocus.Negative);
            result = dialogResult.Result;
        }

        return result == YesNoCancelDialogResult.Yes;
    }

    /// <summary>
    /// The items-saved message is not awaited, so this method stays synchronous and returns before
    /// the message is handled.
    /// </summary>
    protected void RefreshItemView(bool sendConfigHasChangedMessage = true)
    {
        var itemCollection = GetCollection();
        var contentType = GetContentType();

        HasItems = itemCollection.Any();

        RefreshFilter();

        if (sendConfigHasChangedMessage)
        {
            _MessageService.SendItemsHaveBeenSavedMessage(contentType);
        }
    }

    protected virtual void RefreshFilter()
    {
        ItemView?.Refresh();
    }

    /// <summary> Sets a property to the content in UnsavedContentStorage if UnsavedContentStorage has unsaved changes.
    /// The property is reverted in the item itself. RemoveUnsavedChangesFlag will remove the unsaved content flag from the storage so the caller can set the property manually </summary>
    protected void SetValueFromContentStorageAndRevert<TProperty>(T item, Action<TProperty> propertySetter, string storageKey, bool removeUnsavedChangesFlag = false)
    {
        // The stored value is read and passed to the setter before RevertUnsavedContent runs;
        // nothing happens when the storage holds no change under that key.
        if (!_ContentStorage.HasUnsavedChange<T, TProperty>(item, storageKey))
        {
            return;
        }

        var itemSourceList = _ContentStorage.GetUnsavedContent<TProperty>(item, storageKey);
        propertySetter(itemSourceList);
        _ContentStorage.RevertUnsavedContent<T, TProperty>(item, storageKey, removeUnsavedChangesFlag);
    }

    /// <summary>
    /// Generated by the ObservableProperty attribute, so it runs only when CurrentItem is set to a
    /// different value; as async void its exceptions do not reach the setter.
    /// </summary>
    async partial void OnCurrentItemChanged(T value)
    {
        await CurrentItemChanged(value);
    }
}
