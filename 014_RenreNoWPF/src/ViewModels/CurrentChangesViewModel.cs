/*
 * Drives the page that lists pending configuration changes and sends them to a host. A lookup asks
 * the changes tracker service for a ConfigurationChange. The result becomes grouped list rows,
 * statistics and counters, and it is also kept as the snapshot that the next transfer sends.
 * Datakonfig values arrive by messenger and are either pushed at once or queued in
 * _DataKonfigsToPush; a transfer pushes the queue after the configuration save. There are two
 * transfer paths: a full one with pauses and cancellation, and a quick save that follows a save
 * message and covers only the saved content type. Sync flags drive a progress overlay that
 * commands and Enter/Escape close, and CleanUp removes the message registrations.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Messages;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using SiMon_Common.Services;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Messages.Async;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;

namespace RenreNo.WPF.ViewModels;

public partial class CurrentChangesViewModel : DevOpsViewModelCacheBase,
    ICanSaveCurrent,
    ICanSave,
    ICleanUp,
    ICanExecuteCommandOnNavigation
{
    #region Private Fields

    /// <summary>
    /// Plain list behind ChangeStatisticsView; it raises no change events, so every rebuild must be
    /// followed by a view Refresh.
    /// </summary>
    private readonly List<ChangeStatistic> _ChangeStatistics = [];
    /// <summary>
    /// Header and item rows behind ChangedConfigItemsView, rebuilt by LookUpChanges; like the
    /// statistics list it needs an explicit Refresh after each change.
    /// </summary>
    private readonly List<ChangeListBase> _AllChangeItems = [];
    /// <summary>
    /// Queue of datakonfig values waiting for the next transfer. AddOrUpdateDKForDataKonfigQueue
    /// keeps at most one entry per datakonfig, matched with Equals. Its count is added to the
    /// updated total in SendChangeCountMessage.
    /// </summary>
    private readonly ObservableCollection<ChangeListDKPushItem> _DataKonfigsToPush = [];
    private readonly InstanceSettings _InstanceSettings;
    private readonly IUserCreatedDatakonfigService _UserCreatedDatakonfigService;
    private readonly IConfigChangesTrackerService _ConfigChangesTrackerService;
    private readonly DevOpsSaveDataService _SaveDataService;

    /// <summary>
    /// Replaced at the start of each full transfer; CancelAsync cancels whichever source is
    /// current.
    /// </summary>
    private CancellationTokenSource _TokenSource;
    /// <summary>
    /// Snapshot from the latest LookUpChanges. TransferChangesWithDelays sends this and not a fresh
    /// lookup, so it stays null and transfers no configuration until the first lookup has run.
    /// </summary>
    private ConfigurationChange _CurrentChangedData;

    #endregion

    #region Observable Properties

    /// <summary>
    /// Read by ItemFilter; the PropertyChanged handler in the constructor refreshes the view
    /// whenever this changes.
    /// </summary>
    [ObservableProperty]
    private string _FilterText = "";

    [ObservableProperty]
    private ObservableCollection<LogItem> _InfoItems = [];

    /// <summary>
    /// With HasSyncFinished and WasSyncSuccessful this forms the overlay state: active and
    /// unfinished while running, finished with a result afterwards, and reset by HideSyncControl.
    /// </summary>
    [ObservableProperty]
    private bool _IsSyncActive;

    [ObservableProperty]
    private bool _HasSyncFinished;

    [ObservableProperty]
    private bool _WasSyncSuccessful;

    /// <summary>
    /// True only while a transfer is running; each transfer clears it in its finally block, so
    /// Escape cancels only during that window.
    /// </summary>
    [ObservableProperty]
    private bool _SavingCanBeCancelled;

    /// <summary>
    /// Combined flag recomputed by UpdateChangedItems from the three more specific flags below.
    /// </summary>
    [ObservableProperty]
    private bool _HasChangedItems;

    [ObservableProperty]
    private bool _HasChangedConfigItems;

    [ObservableProperty]
    private bool _HasQueuedDataKonfigsToPush;

    [ObservableProperty]
    private bool _HasDataKonfigsToCreate;

    /// <summary>
    /// Stays false until ExecuteNavigatedToCommand completes, so NavigateBackToPreviousPage cannot
    /// leave the page during the automatic transfer.
    /// </summary>
    [ObservableProperty]
    private bool _CanNavigateBack;

    [ObservableProperty]
    private int _AddedItemsCount;

    /// <summary>
    /// Counts only configuration updates; queued datakonfigs are added on top when the change count
    /// message is sent.
    /// </summary>
    [ObservableProperty]
    private int _UpdatedItemsCount;

    [ObservableProperty]
    private int _RemovedItemsCount;

    [ObservableProperty]
    private ChangeListItem _CurrentItem;

    [ObservableProperty]
    private ICollectionView _ChangedConfigItemsView;

    [ObservableProperty]
    private ICollectionView _DKPushView;

    [ObservableProperty]
    private ICollectionView _InfoItemsView;

    [ObservableProperty]
    private ICollectionView _ChangeStatisticsView;

    /// <summary>
    /// Passed unchanged to SaveSelection on every configuration transfer.
    /// </summary>
    [ObservableProperty]
    private bool _ShouldTransferIOs;

    #endregion

    #region Constructor

    /// <summary>
    /// The views wrap the backing collections through CollectionViewSource default views. The log
    /// is sorted newest first, and the push queue is sorted by name.
    /// </summary>
    public CurrentChangesViewModel(DevOpsCache cache, DevOpsSaveDataService saveDataService,
        InstanceSettings instanceSettings, IUserCreatedDatakonfigService userCreatedDatakonfigService,
        IConfigChangesTrackerService configChangesTrackerService, ILogger logger, IMessageService messageService) :
        base(cache, messageService, logger)
    {
        _SaveDataService = saveDataService;
        _InstanceSettings = instanceSettings;
        _UserCreatedDatakonfigService = userCreatedDatakonfigService;
        _ConfigChangesTrackerService = configChangesTrackerService;

        InfoItemsView = CollectionViewSource.GetDefaultView(InfoItems);
        InfoItemsView.SortDescriptions.Add(new SortDescription(nameof(LogItem.LogDate), ListSortDirection.Descending));
            
        // The view's filter is ItemFilter, which reads FilterText at the moment the view
        // refreshes.
        ChangedConfigItemsView = CollectionViewSource.GetDefaultView(_AllChangeItems);
        ChangedConfigItemsView.Filter = ItemFilter;

        ChangeStatisticsView = CollectionViewSource.GetDefaultView(_ChangeStatistics);
        DKPushView = CollectionViewSource.GetDefaultView(_DataKonfigsToPush);
        DKPushView.SortDescriptions.Add(new(nameof(ChangeListDKPushItem.DisplayName), ListSortDirection.Ascending));

        // Registration uses the base class messenger and stays active until CleanUp removes it.
        RegisterMessageHandler(_Messenger);

        // The filter predicate is not re-run by itself, so a refresh is needed after each
        // FilterText change to apply the new text.
        PropertyChanged += (_, e) =>
        {
            switch (e.PropertyName)
            {
                case nameof(FilterText):
                    ChangedConfigItemsView?.Refresh();
                    break;
            }
        };
    }

    #endregion

    #region ICanExecuteCommandOnNavigation implementation

    /// <summary>
    /// Arguments other than CurrentChangesNavigatedToCommand are ignored. In that case the method
    /// returns before CanNavigateBack is set.
    /// </summary>
    public async Task ExecuteNavigatedToCommand(object item)
    {
        if (item is not CurrentChangesNavigatedToCommand command)
            return;

        switch (command)
        {
            // The lookup runs first because the transfer sends the snapshot stored in
            // _CurrentChangedData.
            case CurrentChangesNavigatedToCommand.LookupTransfer:
                await LookUpChanges();
                await SendChangesToHost();
                break;
            case CurrentChangesNavigatedToCommand.LookupTransferAndReload:
                await LookUpChanges();
                await SendChangesToHostAndReload();
                break;
            case CurrentChangesNavigatedToCommand.Undefined:
                break;
            default:
                break;
        }

        // Set after any handled command, including Undefined, once the transfer has finished or
        // failed with a result.
        CanNavigateBack = true;
        await Task.CompletedTask;
    }

    #endregion

    #region Public/private methods

    /// <summary>
    /// An empty or whitespace filter shows everything. Otherwise an item is kept when its
    /// DisplayName contains the text, ignoring case; for example, "abc" keeps "MyABCItem".
    /// </summary>
    private bool ItemFilter(object item)
    {
        if (string.IsNullOrWhiteSpace(FilterText))
            return true;

        // Headers always stay visible, so a group can show a header with no matching items under
        // it.
        if (item is ChangeListHeader)
            return true;

        // Rows of any other type are hidden while a filter is active.
        if (item is not ChangeListItem changeListItem)
            return false;

        var filter = FilterText;
        var displayName = changeListItem.DisplayName;
        var containsFilter = displayName.Contains(filter, StringComparison.OrdinalIgnoreCase);
        return containsFilter;
    }

    /// <summary>
    /// Null messengers are tolerated so the constructor does not fail without one.
    /// </summary>
    private void RegisterMessageHandler(IMessenger messenger)
    {
        if (messenger == null)
            return;

        messenger.Register<ItemsHaveBeenSavedMessage>(this, ItemsHaveBeenSavedMessageHandler);
        messenger.Register<PushDataKonfigValueMessage>(this, PushDatakonfigValueMessageHandler);
        messenger.Register<PushDatakonfigPropertyChangedValue>(this, DkPropertyChangeMessageHandler);
        Debug.WriteLine("Message handler for CurrentChangesViewModel are now registered");
    }

    private void UnregisterMessageHandler(IMessenger messenger)
    {
        if (messenger == null)
            return;

        messenger.Unregister<ItemsHaveBeenSavedMessage>(this);
        messenger.Unregister<PushDataKonfigValueMessage>(this);
        messenger.Unregister<PushDatakonfigPropertyChangedValue>(this);
        Debug.WriteLine("Message handler for CurrentChangesViewModel are now unregistered");
    }

    private async void DkPropertyChangeMessageHandler(object receiver, PushDatakonfigPropertyChangedValue message)
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// Registered as a messenger callback, so it is async void and nobody awaits it.
    /// </summary>
    private async void ItemsHaveBeenSavedMessageHandler(object receiver, ItemsHaveBeenSavedMessage message)
    {
        if (message == null)
            return;

        var changeType = message.ItemType;
        var additionalInfo = message.AdditionalInfo;
        var isInfoOnly = message.IsInformationOnly;

        // Saves of DK or MacroTemplate content refresh the cache's macro template metadata on a
        // thread pool thread before any lookup or transfer runs.
        var specialTypeTask = changeType switch
        {
            SavableContent.DK => Task.Run(() => Cache.SetMacroTemplateMetaData()),
            SavableContent.MacroTemplate => Task.Run(() => Cache.SetMacroTemplateMetaData()),
            _ => Task.CompletedTask,
        };
        await specialTypeTask;

        // Information-only messages never trigger quick save; they only refresh the lookup.
        if (!isInfoOnly && _InstanceSettings.UseQuickSave)
        {
            await HandleQuickSave(message);
            return;
        }

        await LookUpChanges();
    }

    /// <summary>
    /// Asks whether to transfer right away. Yes sends only the save types for the saved content;
    /// any other answer just refreshes the lookup.
    /// </summary>
    private async Task HandleQuickSave(ItemsHaveBeenSavedMessage message)
    {

        var result =
            await _MessageService.SendYesNoCancelRequest("Transfer to host directly?",
                "Do you want to transfer the saved data to host directly?", "transfer_data_when_saving",
                YesNoCancelDialogButtonFocus.Positive, dontAskMeAgain: false);
        // A null reply ends the handling without even a lookup.
        if (result == null)
            return;

        var dialogResult = result.Result;
        if (dialogResult != YesNoCancelDialogResult.Yes)
        {
            await LookUpChanges();
            return;
        }

        var saveContentType = message.ItemType;
        await TransferChangesWithoutDelays(saveContentType);

        await Task.CompletedTask;
    }

    /// <summary>
    /// Also a messenger callback. PushImmediately skips the queue entirely, and the true argument
    /// drops any entry already queued for the same datakonfig.
    /// </summary>
    private async void PushDatakonfigValueMessageHandler(object receiver, PushDataKonfigValueMessage message)
    {
        if (message == null)
            return;

        var dks = message.DataKonfigs;
        var value = message.Value;

        if (message.PushImmediately)
        {
            await PushDataKonfigValues(dks, value, true);
            return;
        }

        await AddOrUpdateDKsForDataKonfigQueue(dks, value);

        // The traced value is cut to 50 characters to keep the log line short.
        var debugDKString = string.Join(", ", dks.Select(x => x.sName));
        Trace.TraceInformation("Queued post-dk for dk " + debugDKString + " with value " +
                               value.ToString().Truncate(50));
    }

    /// <summary>
    /// Passes false to suppress per-item count messages, then sends a single one after the whole
    /// list is processed.
    /// </summary>
    private async Task AddOrUpdateDKsForDataKonfigQueue(List<clsDataKonfig> dks, object value)
    {
        foreach (var dk in dks)
        {
            await AddOrUpdateDKForDataKonfigQueue(dk, value, false);
        }

        await SendChangeCountMessage();
    }

    private async Task AddOrUpdateDKForDataKonfigQueue(clsDataKonfig dk, object value, bool sendChangeCountMessage = true)
    {
        // The same datakonfig object or an Equals match means the entry is updated in place
        // instead of being added twice.
        var queuedDKitem = _DataKonfigsToPush.FirstOrDefault(x => Equals(x.DataKonfig, dk));
        if (queuedDKitem == null)
        {
            // A new entry is skipped when the value's string form equals the datakonfig's
            // LastValue. For example, LastValue "5" and an int value 5 queue nothing.
            if (string.Equals(dk.LastValue, value.ToString()))
            {
                Trace.TraceInformation("Did not add datakonfig value to pushable items for dk " + dk.sName +
                                       ", because the value did not change");
                return;
            }

            _DataKonfigsToPush.Add(new ChangeListDKPushItem(dk, value));
            HasQueuedDataKonfigsToPush = true;
            UpdateChangedItems();

            if (sendChangeCountMessage)
                await SendChangeCountMessage();
        }
        else
        {
            // Updating an existing entry leaves the queue count unchanged, so no count message is
            // sent on this branch.
            if (Equals(queuedDKitem.PushValue, value.ToString()))
            {
                Trace.TraceInformation(
                    "Did not update pushvalue for dk " + dk.sName + ", because the value did not change");
                return;
            }

            queuedDKitem.PushValue = value;
        }
    }

    #endregion

    #region Command methods

    /// <summary>
    /// Resets the overlay and clears the log and latest entry, so the next run starts with an empty
    /// log.
    /// </summary>
    [RelayCommand]
    private async Task HideSyncControl()
    {
        IsSyncActive = false;
        SavingCanBeCancelled = false;
        InfoItems.Clear();
        LatestLogItem = null;
        await Task.CompletedTask;
    }

    /// <summary>
    /// The overlay is reset even when leaving is not yet allowed.
    /// </summary>
    [RelayCommand]
    private async Task NavigateBackToPreviousPage()
    {
        IsSyncActive = false;
        SavingCanBeCancelled = false;
        InfoItems.Clear();
        LatestLogItem = null;

        if (!CanNavigateBack)
            return;

        await _Messenger.Send<TrySwitchBackContentMessageAsync>();
    }

    /// <summary>
    /// The flags are set even without a token source, so the overlay always shows a finished,
    /// unsuccessful state.
    /// </summary>
    [RelayCommand]
    private async Task CancelAsync()
    {
        // The token is checked by the Task.Delay calls, by the push loop and by the save service
        // through SaveHostDataArguments.
        if (_TokenSource != null)
            await _TokenSource.CancelAsync();

        AddToActivityLog("Current operation has been cancelled", MessagePriority.Default);
        SavingCanBeCancelled = false;
        WasSyncSuccessful = false;
        IsSyncActive = false;
        HasSyncFinished = true;
    }

    /// <summary>
    /// Keeps the overlay open while a transfer runs, and after a failed run so its log stays
    /// readable; otherwise it hides.
    /// </summary>
    [RelayCommand]
    private async Task HideSyncControlIfFinished()
    {
        if (IsSyncActive && !HasSyncFinished)
            return;

        if (IsSyncActive && HasSyncFinished && !WasSyncSuccessful)
            return;

        await HideSyncControl();
    }

    #endregion

    #region Public methods

    /// <summary>
    /// Transfers the changed items to host.
    /// </summary>
    public async Task SaveCurrent() => await SendChangesToHost();
    public bool HasUnsavedContent() => false;

    #endregion

    #region Base class implementation

    /// <summary>
    /// Flags are read once before either branch runs. An Escape that cancels therefore does not
    /// also hide the overlay in the same key press.
    /// </summary>
    protected override async Task OnKeyPress(KeyEventArgs e)
    {
        var isSyncCurrentlyActive = IsSyncActive;
        var hasSyncFinished = HasSyncFinished;
        var canSyncBeCancelled = SavingCanBeCancelled;

        var enterWasPressed = e.Key == Key.Enter;
        var escapeWasPressed = e.Key == Key.Escape;
        // Cancellation takes priority while the run can still be cancelled. After that, the next
        // Escape falls into the hide branch because CancelAsync sets HasSyncFinished.
        if (isSyncCurrentlyActive && canSyncBeCancelled && escapeWasPressed)
        {
            await CancelAsync();
            return;
        }

        if (hasSyncFinished && (enterWasPressed || escapeWasPressed))
        {
            await HideSyncControl();
            return;
        }
    }

    /// <summary>
    /// Must be called when the view model is dropped, or the messenger keeps delivering messages to
    /// it.
    /// </summary>
    public void CleanUp()
    {
        var messenger = _Messenger;
        if (messenger != null)
            UnregisterMessageHandler(messenger);
    }

    #endregion

    #region Changes

    /// <summary>
    /// Also a RelayCommand. It returns the new snapshot so transfers can act on it after saving.
    /// Exceptions from the tracker propagate, but the busy indicator is still cleared by the
    /// finally block.
    /// </summary>
    [RelayCommand]
    private async Task<ConfigurationChange> LookUpChanges()
    {
        try
        {
            AddToActivityLog("Looking up changes.");
            // Other receivers of this message clear their selected item before the list is
            // rebuilt.
            _Messenger.Send(new ResetCurrentItemMessage(this));

            _MessageService.SendBusyMessage(true, "Verifying data", false, _Cache.Identifier);
            // ConfigureAwait(true) resumes on the captured context, which the following collection
            // and property updates on bound data rely on.
            var changes =
                await _ConfigChangesTrackerService.FindChangesInConfigurationAsync().ConfigureAwait(true);

            var allChangesOrderedByType = OrderChangesByType(changes);
            var changeStatistics = CreateCurrentChangeStatistics(changes);

            _AllChangeItems.Clear();
            _AllChangeItems.AddRange(allChangesOrderedByType);
            // Refresh is needed because the backing list raises no change notifications.
            ChangedConfigItemsView?.Refresh();

            _ChangeStatistics.Clear();
            _ChangeStatistics.AddRange(changeStatistics);
            ChangeStatisticsView?.Refresh();

            _CurrentChangedData = changes;

            var hasConfigChanges = changes.HasChangedData();
            HasChangedConfigItems = hasConfigChanges;

            // The "changes" log line considers queued datakonfigs as well, even when the
            // configuration itself is unchanged.
            var hasDataKonfigUpdates = _DataKonfigsToPush.Count > 0;
            var hasAnyUpdates = hasDataKonfigUpdates || hasConfigChanges;
            if (hasAnyUpdates)
            {
                AddToActivityLog("There are some updated changes.", MessagePriority.Default);
            }
            else
            {
                AddToActivityLog("No changes detected.", MessagePriority.Default);
            }

            UpdateChangedItems();
            SetCurrentCountValues(changes);
            await SendChangeCountMessage();
        }
        finally
        {
            // The busy indicator is cleared even when the lookup throws.
            _MessageService.SendBusyMessage(false);   
        }

        return _CurrentChangedData;
    }


    /// <summary>
    /// Builds the flat rows: one header per ReadableTypeDescription in ascending order, followed by
    /// that group's items sorted by DisplayName. A null change yields an empty list.
    /// </summary>
    private static List<ChangeListBase> OrderChangesByType(ConfigurationChange changes)
    {
        if (changes == null)
            return [];

        var addedItems = changes.AddedItems;
        var removedItems = changes.RemovedItems;
        var updatedItems = changes.UpdatedItems;
        var totalCount = addedItems.Count + removedItems.Count + updatedItems.Count;

        var allChangedItems = new List<ChangeListItem>(totalCount);
        // SetCount sizes the list before AsSpan, so the span covers totalCount slots for the three
        // copies. This requires all three sources to be List<ChangeListItem>.
        CollectionsMarshal.SetCount(allChangedItems, totalCount);
        var allChangedItemsSpan = CollectionsMarshal.AsSpan(allChangedItems);

        int offset = 0;
        var addedItemSpan = CollectionsMarshal.AsSpan(addedItems);
        addedItemSpan.CopyTo(allChangedItemsSpan.Slice(offset, addedItemSpan.Length));
        offset += addedItemSpan.Length;

        var removedItemSpan = CollectionsMarshal.AsSpan(removedItems);
        removedItemSpan.CopyTo(allChangedItemsSpan.Slice(offset, removedItemSpan.Length));
        offset += removedItemSpan.Length;

        var updatedItemSpan = CollectionsMarshal.AsSpan(updatedItems);
        updatedItemSpan.CopyTo(allChangedItemsSpan.Slice(offset, updatedItemSpan.Length));
        offset += updatedItemSpan.Length;

        var allChangesListingItems = new List<ChangeListBase>();
        // Example: added B (type "Screen") with updated A ("Screen") and C ("Alarm") gives Header
        // Alarm, C, Header Screen, A, B.
        var orderedGroupKeys = allChangedItems.GroupBy(x => x.ReadableTypeDescription)
            .OrderBy(x => x.Key);

        foreach (var changeGroupType in orderedGroupKeys)
        {
            var changesGroupTypeHeaderListItem = new ChangeListHeader(changeGroupType.Key);
            allChangesListingItems.Add(changesGroupTypeHeaderListItem);

            // OrderBy is stable, so items with equal names keep the added, removed, updated order
            // produced by the copy above.
            var orderedGroupChanges = changeGroupType.OrderBy(x => x.DisplayName);
            allChangesListingItems.AddRange(orderedGroupChanges);
        }

        return allChangesListingItems;
    }

    /// <summary>
    /// Always returns four entries in a fixed order. A null change gives zero for the first three,
    /// but the datakonfig count still comes from the queue.
    /// </summary>
    private List<ChangeStatistic> CreateCurrentChangeStatistics(ConfigurationChange changes)
    {
        var currentChangeStatistics = new List<ChangeStatistic>();

        var addedItemsCount = 0;
        var removedItemsCount = 0;
        var updatedItemsCount = 0;
        if (changes != null)
        {
            addedItemsCount = changes.AddedItems.Count;
            removedItemsCount = changes.RemovedItems.Count;
            updatedItemsCount = changes.UpdatedItems.Count;
        }

        var updatedDatakonfigsCount = _DataKonfigsToPush.Count;

        currentChangeStatistics.Add(new ChangeStatistic("Added items", addedItemsCount));
        currentChangeStatistics.Add(new ChangeStatistic("Updated items", updatedItemsCount));
        currentChangeStatistics.Add(new ChangeStatistic("Removed items", removedItemsCount));
        currentChangeStatistics.Add(new ChangeStatistic("Updated datakonfigs", updatedDatakonfigsCount));

        return currentChangeStatistics;
    }

    private void SetCurrentCountValues(ConfigurationChange changes)
    {
        // With a null change the previous counter values are left untouched.
        if (changes == null)
            return;

        AddedItemsCount = changes.AddedItems.Count;
        RemovedItemsCount = changes.RemovedItems.Count;
        UpdatedItemsCount = changes.UpdatedItems.Count;
    }

    private async Task SendChangeCountMessage()
    {
        var totalItemsAdded = AddedItemsCount;
        var totalItemsRemoved = RemovedItemsCount;
        // Queued datakonfigs count as updates. For example, 2 updated items and 3 queued values
        // are reported as 5.
        var totalItemsUpdated = UpdatedItemsCount + _DataKonfigsToPush.Count;

        await _MessageService.SendChangeCountMessage(totalItemsAdded, totalItemsRemoved, totalItemsUpdated);
    }

    /// <summary>
    /// Pushes every queued value in order, then empties the queue and refreshes the flags and
    /// count.
    /// </summary>
    private async Task PushQueuedDataKonfigValues(CancellationToken? token = null)
    {
        foreach (var dkToPush in _DataKonfigsToPush)
        {
            var dk = dkToPush.DataKonfig;
            var value = dkToPush.PushValue;
            // cleanQueuedItemAfterwards keeps its default of false here, so the queue is not
            // modified while this loop is enumerating it.
            await PushDataKonfigValue(dk, value);

            // Checked after each push. On cancellation the method returns before the clear below,
            // so the queue and its flags stay as they were.
            if (token?.IsCancellationRequested == true)
                return;
        }

        _DataKonfigsToPush.Clear();
        HasQueuedDataKonfigsToPush = false;
        UpdateChangedItems();
        await SendChangeCountMessage();
    }

    /// <summary>
    /// Shared rule for the combined flag, called after every change to one of its inputs.
    /// </summary>
    private void UpdateChangedItems()
    {
        HasChangedItems = HasChangedConfigItems || HasQueuedDataKonfigsToPush || HasDataKonfigsToCreate;
    }

    /// <summary>
    /// Pushes the same value to each datakonfig, with one count message at the end instead of one
    /// per item.
    /// </summary>
    private async Task PushDataKonfigValues(List<clsDataKonfig> dks, object value,
        bool cleanQueuedItemAfterwards = false)
    {
        foreach (var dk in dks)
        {
            await PushDataKonfigValue(dk, value, cleanQueuedItemAfterwards, false);
        }

        await SendChangeCountMessage();
    }

    private async Task PushDataKonfigValue(clsDataKonfig dk, object value, bool cleanQueuedItemAfterwards = false,
        bool sendChangeCountMessage = true)
    {
        var cachedDKs = _Cache.NewDKCacheDictionary;
        var dksname = dk.sName;
        // The cache is keyed by sName. A datakonfig missing there is only logged, and any queued
        // entry for it is left in place.
        if (!cachedDKs.ContainsKey(dksname))
        {
            _Logger.LogInfo("Tried to push dk " + dksname + ", which could not be found in current cache");
            return;
        }

        // The queued entry is removed only after this push call has returned.
        _SaveDataService.PushDataKonfigValue(dk, value);
        if (cleanQueuedItemAfterwards)
        {
            var queuedDKItem = _DataKonfigsToPush.FirstOrDefault(x => Equals(x.DataKonfig, dk));
            if (queuedDKItem == null)
                return;

            await RemoveQueuedDK(queuedDKItem, sendChangeCountMessage);
        }
    }

    /// <summary>
    /// Bound to the queue list so a single value can be discarded without pushing it.
    /// </summary>
    [RelayCommand]
    private async Task RemovePushDK(ChangeListDKPushItem item)
    {
        if (item == null)
            return;

        await RemoveQueuedDK(item);
        await _MessageService.SendToastMessage("Removed dk " + item.DisplayName + " from push value queue");
    }

    private async Task RemoveQueuedDK(ChangeListDKPushItem queuedDKItem, bool sendChangeCountMessage = true)
    {
        _DataKonfigsToPush.Remove(queuedDKItem);
        // The flag is recomputed from the count, so removing an entry that is not in the queue
        // leaves it consistent.
        HasQueuedDataKonfigsToPush = _DataKonfigsToPush.Count > 0;
        UpdateChangedItems();
        if (sendChangeCountMessage)
            await SendChangeCountMessage();
    }

    [RelayCommand]
    private async Task SendChangesToHost()
    {
        await TransferChangesWithDelays();
    }

    [RelayCommand]
    private async Task SendChangesToHostAndReload()
    {
        var result = await TransferChangesWithDelays();
        // Reload follows only a Success result; NoChanges, Failure and Cancelled skip it.
        if (result == TransferResult.Success)
        {
            AddToActivityLog("Starting reload");
            await _MessageService.SendHostReloadMessage(_Cache.Identifier, false, "User request");
            AddToActivityLog("Finished reload");
        }
    }

    #endregion

    #region Sending configuration and datakonfigs to host

    /// <summary>
    /// Full transfer path: pauses between steps, the cancellable token, a follow-up lookup, and an
    /// early NoChanges return that never shows the overlay.
    /// </summary>
    private async Task<TransferResult> TransferChangesWithDelays()
    {
        AddToActivityLog("Transferring changes to host.");
        // A fresh source per run means an earlier cancellation does not affect this run.
        _TokenSource = new CancellationTokenSource();
        var token = _TokenSource.Token;

        var changedData = _CurrentChangedData;
        var hasConfigChanges = changedData != null && changedData.HasChangedData();
        var hasDKsToPush = _DataKonfigsToPush.Count > 0;
        // Datakonfigs the cache marks for creation count as work even when nothing else changed.
        var dksToCreate = _Cache.DataKonfigsToCreate.Select(x => x.Value).ToList();
        var hasDKsToCreate = dksToCreate.Count > 0;

        if (!hasConfigChanges && !hasDKsToPush && !hasDKsToCreate)
        {
            AddToActivityLog("No changes to transfer.");
            return TransferResult.NoChanges;
        }

        SavingCanBeCancelled = true;
        IsSyncActive = true;
        HasSyncFinished = false;

        try
        {
            // Calling the method starts the configuration save here. TransferChanges then awaits
            // it, so its first delay runs alongside the save.
            var transferTask = TransferConfigChanges(changedData);
            var transferResult = await TransferChanges(transferTask, hasDKsToPush, true, token);

            // && binds tighter than ||. The run counts as successful when the save succeeded, or
            // when there was no configuration to save and it reported NoChanges, for example when
            // only queued datakonfigs existed.
            var transferSuccessful =
                !hasConfigChanges && transferResult == TransferResult.NoChanges ||
                transferResult == TransferResult.Success;

            HasSyncFinished = true;
            WasSyncSuccessful = transferSuccessful;

            if (transferSuccessful)
            {
                // A fresh lookup replaces the snapshot. If datakonfigs were marked for creation,
                // values from the detected datakonfig updates are copied across and the list is
                // looked up again.
                var changes = await LookUpChanges();
                if (hasDKsToCreate && changes != null)
                {
                    await UpdateDataKonfigs(changes);
                    await LookUpChanges();
                }
            }

            AddToActivityLog("Finished transferring changes to host.", MessagePriority.Default);
            return transferSuccessful ? TransferResult.Success : TransferResult.Failure;
        }
        catch (TaskCanceledException)
        {
            // Raised by a cancelled Task.Delay. WasSyncSuccessful is not touched here; CancelAsync
            // has already set the flags.
            HasSyncFinished = true;
            return TransferResult.Cancelled;
        }
        finally
        {
            // Clearing this in finally means Escape can no longer cancel once the run has ended in
            // any way.
            SavingCanBeCancelled = false;
        }
    }

    /// <summary>
    /// Transfers changes by save type quick setting quick
    /// </summary>
    private async Task<TransferResult> TransferChangesWithoutDelays(SavableContent savableContent)
    {
        // Quick-save variant. It does not return early when there is nothing to send, and any
        // NoChanges result counts as success.
        var hasDKsToPush = _DataKonfigsToPush.Count > 0;
        var dksToCreate = _Cache.DataKonfigsToCreate.Select(x => x.Value).ToList();
        var hasDKsToCreate = dksToCreate.Count > 0;

        // The overlay opens on this path as well, so the user sees progress and result.
        SavingCanBeCancelled = true;
        IsSyncActive = true;
        HasSyncFinished = false;

        try
        {
            var transferTask = GetTransferTaskForQuickSave(savableContent);
            // CancellationToken.None disables the pauses and the cancellation checks in
            // TransferChanges. The save itself still receives the _TokenSource token.
            var transferResult = await TransferChanges(transferTask, hasDKsToPush, false, CancellationToken.None);

            var transferSuccessful = transferResult == TransferResult.NoChanges ||
                                     transferResult == TransferResult.Success;

            HasSyncFinished = true;
            WasSyncSuccessful = transferSuccessful;

            if (transferSuccessful)
            {
                var changes = await LookUpChanges();
                if (hasDKsToCreate && changes != null)
                {
                    await UpdateDataKonfigs(changes);
                    await LookUpChanges();
                }
            }

            return transferSuccessful ? TransferResult.Success : TransferResult.Failure;
        }
        finally
        {
            SavingCanBeCancelled = false;
        }
    }

    /// <summary>
    /// Maps the saved content kind to its save types and transfers exactly those, whether or not
    /// the last lookup found changes in them.
    /// </summary>
    private async Task<TransferResult> GetTransferTaskForQuickSave(SavableContent savableContent)
    {
        var typesToTransfer = SaveHostDataService.GetSaveTypesForSavableContentEnum(savableContent);
        return await TransferConfigChanges(typesToTransfer);
    }

    /// <summary>
    /// Fixed sequence: await the configuration save, update the storage datakonfig for user-created
    /// datakonfigs, then push the queue. The returned result comes from the configuration save
    /// only.
    /// </summary>
    private async Task<TransferResult> TransferChanges(Task<TransferResult> transferTask, bool hasDKsToPush,
        bool insertStepDelays, CancellationToken token)
    {
        // With pauses on, the waits are 1000 ms before the save, 2500 ms after it, then 2500 ms
        // and 1000 ms around the push message. Each wait throws TaskCanceledException when the
        // token is cancelled.
        if (insertStepDelays)
            await Task.Delay(1000, token);

        var transferResult = await transferTask;

        if (insertStepDelays)
            await Task.Delay(2500, token);

        // Runs whatever the save result was.
        await UpdateUserCreatedDatakonfigsStorageDK();

        if (hasDKsToPush)
        {
            AddToActivityLog("Pushing datakonfigs", MessagePriority.Default);
            await PushQueuedDataKonfigValues(token);
            // A cancellation during the push loop ends the method with Cancelled and skips the
            // remaining pauses.
            if (token.IsCancellationRequested)
                return TransferResult.Cancelled;

            if (insertStepDelays)
                await Task.Delay(2500, token);

            AddToActivityLog("Pushed datakonfigs", MessagePriority.Default);

            if (insertStepDelays)
                await Task.Delay(1000, token);
        }

        return transferResult;
    }

    private async Task UpdateUserCreatedDatakonfigsStorageDK()
    {
        var service = _UserCreatedDatakonfigService;
        // Nothing is stored when no user-created datakonfigs exist.
        if (service.UserCreatedDataKonfigs.Count == 0)
            return;

        await service.UpdateStorageDatakonfig();
    }

    private async Task UpdateDataKonfigs(ConfigurationChange changes)
    {
        // Returns unless the changed save types contain a Datakonfigs key.
        if (!changes.ChangedSaveTypes.ContainsKey(DevOpsSaveType.Datakonfigs))
            return;

        Trace.TraceInformation("Found changed datakonfigs");
        var cachedDataKonfigs = _Cache.NewDKCacheDictionary;
        // Only Updated entries of the Datakonfigs save type are considered, taken from the
        // UpdatedItems list.
        var updatedDataKonfigChanges = changes.UpdatedItems.Where(x =>
            x.ChangeType == ChangeType.Updated && x.SaveType == DevOpsSaveType.Datakonfigs);
        foreach (var updatedDataKonfigChange in updatedDataKonfigChanges)
        {
            // Entries whose items are not clsDataKonfig are skipped. The call below copies
            // property values from the entry's OldItem onto its UpdatedItem object.
            var currentDataKonfig = updatedDataKonfigChange.UpdatedItem as clsDataKonfig;
            var updatedDataKonfig = updatedDataKonfigChange.OldItem as clsDataKonfig;
            var updatedPropertyInfos = updatedDataKonfigChange.UpdatedProperties;
            if (currentDataKonfig == null || updatedDataKonfig == null)
                continue;

            await UpdateDataKonfig(currentDataKonfig, updatedDataKonfig, updatedPropertyInfos);
        }

        await Task.CompletedTask;
    }

    /// <summary>
    /// Writes into existingDataKonfig the values from updatedDataKonfig for each public
    /// clsDataKonfig property whose name appears in updatedPropertyInfos. An empty list changes
    /// nothing.
    /// </summary>
    private async Task UpdateDataKonfig(clsDataKonfig existingDataKonfig, clsDataKonfig updatedDataKonfig,
        List<PropertyInfo> updatedPropertyInfos)
    {
        var dkType = typeof(clsDataKonfig);
        var dkProperties = dkType.GetProperties();
        // Matching is by name only, so the PropertyInfo objects may come from any type with the
        // same property names.
        var updatedProperties = dkProperties.Where(x => updatedPropertyInfos.Select(e => e.Name).Contains(x.Name));
        foreach (var property in updatedProperties)
        {
            // Properties that cannot be both read and written are skipped, which avoids reflection
            // errors on get-only or set-only properties.
            if (!property.CanWrite || !property.CanRead)
                continue;

            var propertyValue = property.GetValue(updatedDataKonfig);
            property.SetValue(existingDataKonfig, propertyValue);
        }

        await Task.CompletedTask;
    }

    private async Task<TransferResult> TransferConfigChanges(ConfigurationChange changedData)
    {
        // A null snapshot or one without changed data gives NoChanges without calling the save
        // service.
        if (changedData == null || !changedData.HasChangedData())
            return TransferResult.NoChanges;

        var changedTypes = changedData.ChangedSaveTypes;
        var filteredTypes = SaveHostDataService.FilterSupportedSaveTypeDictionary(changedTypes);
        // Unsupported save types are filtered out, then keys whose value is 0 are dropped. For
        // example, {A: 3, B: 0} sends only [A].
        var saveSelection = filteredTypes.Where(x => x.Value != 0).Select(x => x.Key).ToList();
        return await TransferConfigChanges(saveSelection);
    }

    private async Task<TransferResult> TransferConfigChanges(List<DevOpsSaveType> saveSelection)
    {
        // Unknown is returned only for a null selection; an empty list still reaches the save
        // service.
        if (saveSelection == null)
            return TransferResult.Unknown;

        // TransferChangesWithDelays creates a fresh source before calling this, so Cancel reaches
        // the save call too. On the quick save path, a source left from an earlier run is reused
        // unless it has already been cancelled.
        if (_TokenSource == null || _TokenSource.IsCancellationRequested)
            _TokenSource = new CancellationTokenSource();
        var token = _TokenSource.Token;
        // Progress<string> posts each service report to the context captured here, adding it to
        // the activity log.
        var progress = new Progress<string>(x => AddToActivityLog(x));

        // Timeouts for save requests and for the configuration request come from the application
        // settings.
        var waitingIntervalSaveRequests = AppSettings.TimeoutTransferringData;
        var waitingIntervalConfigRequest = AppSettings.TimeoutFetchingInitialData;
        var saveOptions = new SaveHostDataArguments(token, waitingIntervalSaveRequests, progress, true,
            waitingIntervalConfigRequest);
        var result = await _SaveDataService.SaveSelection(saveSelection, saveOptions, ShouldTransferIOs);

        // A failed save is logged at Important priority, so it stands out from the routine
        // messages.
        var resultString = "Operation was " + (!result ? "not " : "") + "successful";
        AddToActivityLog(resultString, result ? MessagePriority.Default : MessagePriority.Important);
        return result ? TransferResult.Success : TransferResult.Failure;
    }

    #endregion

    #region Local enum

    /// <summary>
    /// Outcome of a transfer. Cancelled comes from a cancelled delay or push, NoChanges when
    /// nothing needed saving, and Unknown only from a null save selection.
    /// </summary>
    private enum TransferResult
    {
        Unknown,
        Success,
        Failure,
        NoChanges,
        Cancelled
    }

    #endregion
}
