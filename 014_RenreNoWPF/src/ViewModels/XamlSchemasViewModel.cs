/*
 * Backs the XAML schema editor: it shows the cached schemas as a flat list sorted by name and as a
 * grouped list built from tags. Edits to the XAML text and the description go into the
 * unsaved-content storage and stay there until a save copies them onto the schema object. The tag
 * service supplies the groups, the tag lists and the tag-based filtering. After any change to
 * schemas or descriptions, the view model asks the service to recompute tags, rebuilds the group
 * list and refreshes the views. Saving, reverting, renaming and deleting override hooks of the
 * generic base collection view model. Previews, the include tree and the tag bubble are opened by
 * sending messenger messages.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using OneOf;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Utility;
using RenreNo.WPF.Business;
using RenreNo.WPF.Business.Replaces;
using RenreNo.WPF.Business.Visual;
using RenreNo.WPF.Converters;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Messages.Async;
using RenreNo.WPF.Messages.DropFiles;
using RenreNo.WPF.Messages.ImportExport;
using RenreNo.WPF.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;
using SchemaTags = SiMon_Common.Utility.TagFinder;
using CommandAsync = CommunityToolkit.Mvvm.Input.AsyncRelayCommand;

namespace RenreNo.WPF.ViewModels
{
    public partial class XamlSchemasViewModel : DevOpsCollectionViewModel<clsSchemaXAML>, ICanSaveAll, ICanSave, ICanSaveCurrent, IHaveDebugCommands, ICleanUp
    {
        /// <summary>
        /// Supplies the groups, tag lists, tag selection state and per-schema tag checks that
        /// grouping and filtering depend on; the constructor subscribes to its TagSelectionChanged
        /// event.
        /// </summary>
        private readonly ISchemasTagService _TagService;
        /// <summary>
        /// Used only to read and write the group sorting mode setting.
        /// </summary>
        private readonly ILocalStorageService _LocalStorageService;
        /// <summary>
        /// Backing list of XamlGroups. It holds the XamlSchemaGroup entries first, then one
        /// XamlSchemaItem for each schema without group tags. RecreateXamlGroups clears and refills
        /// it, so any reference to an old entry is stale after a rebuild.
        /// </summary>
        private readonly List<XamlSchemaItemBase> _GroupItems = [];

        /// <summary>
        /// Default view over the plain _GroupItems list, filtered by GroupFilter and sorted by
        /// whatever UpdateGroupSortings last applied; because the list raises no change events, the
        /// view only shows changes after Refresh.
        /// </summary>
        [ObservableProperty]
        public partial ICollectionView XamlGroups { get; set; }
        /// <summary>
        /// Mirrors the tag service's HasAnySchemaTags; set again on every UpdateTags and
        /// UpdateTagsForSchema.
        /// </summary>
        [ObservableProperty]
        public partial bool HasXAMLsWithTags { get; set; }
        [ObservableProperty]
        public partial ICollectionView FoundTags { get; set; }
        /// <summary>
        /// Raised when the editor text is set outside of item changing, or when an unsaved XAML
        /// value is found on load; lowered only by ResetUnsavedFlags.
        /// </summary>
        [ObservableProperty]
        public partial bool XAMLSchema_IsUnsaved { get; set; }
        /// <summary>
        /// Same as the XAML flag but for the description: raised by the Description setter or on
        /// load, lowered by ResetUnsavedFlags.
        /// </summary>
        [ObservableProperty]
        public partial bool Description_IsUnsaved { get; set; }

        [ObservableProperty]
        public partial bool IsAdvancedFilterVisible { get; set; }
        [ObservableProperty]
        public partial bool IsControlsToolboxVisible { get; set; }
        [ObservableProperty]
        [NotifyPropertyChangedFor(nameof(IsToolboxButtonVisible))]
        public partial bool IsReplacesToolboxVisible { get; set; }
        /// <summary>
        /// When this becomes true, the PropertyChanged handler hides both toolboxes;
        /// IsToolboxButtonVisible is its negation, hence the extra change notification.
        /// </summary>
        [ObservableProperty]
        [NotifyPropertyChangedFor(nameof(IsToolboxButtonVisible))]
        public partial bool IsToolboxSelectionVisible { get; set; }
        [ObservableProperty]
        public partial bool IsSavingSubMenuVisible { get; set; }
        [ObservableProperty]
        public partial bool IsPreviewSubMenuVisible { get; set; }

        [ObservableProperty]
        public partial ICollectionView XamlReplaceTypeView { get; set; }
        [ObservableProperty]
        public partial XamlReplaceType SelectedXamlReplaceType { get; set; }
        [ObservableProperty]
        public partial XamlToolboxReplaceItem SelectedReplaceItem { get; set; }

        [ObservableProperty]
        public partial ICollectionView XamlControlTypeView { get; set; }
        [ObservableProperty]
        public partial XamlControlType SelectedXamlControlType { get; set; }
        [ObservableProperty]
        public partial XamlToolboxControlItem SelectedControl { get; set; }

        [ObservableProperty]
        public partial XamlSchemaItemBase CurrentGroupItem { get; set; }

        [ObservableProperty]
        public partial bool KeepTagBubbleOpen { get; set; }
        [ObservableProperty]
        public partial bool IsTagBubbleOpen { get; set; }

        /// <summary>
        /// Current sort of the grouped view; only UpdateGroupSortings assigns it, right after
        /// applying the matching sort descriptions.
        /// </summary>
        [ObservableProperty]
        public partial XamlGroupSortingMode GroupSortingMode { get; set; }

        /// <summary>
        /// Makes InitGroupSortingMode read and apply the stored setting at most once per instance.
        /// </summary>
        private bool _GroupSortingsInitialised;
        /// <summary>
        /// Backing field of CurrentEditorText; starts empty and ClearLoadedItem resets it to empty.
        /// </summary>
        private string _CurrentEditorText = "";
        /// <summary>
        /// Returns the stored unsaved description of the current item when one exists, otherwise
        /// the Description field; it has no change notification of its own, so bindings only see a
        /// new value when something else triggers a re-read.
        /// </summary>
        public string WorkingDescription
        {
            get
            {
                clsSchemaXAML? item = CurrentItem;

                if (item is not null &&
                    _ContentStorage.TryGetUnsavedContent(item, Services.UnsavedStorageKeys.Schema.Description, out string unsavedCodeDescription))
                    return unsavedCodeDescription;

                return Description;
            }
        }

        /// <summary>
        /// Refilled in place by UpdateTags and UpdateTagsForSchema from GetTags(true); exposed
        /// unchanged through AllTags.
        /// </summary>
        private readonly List<TagHelper> _AllTags = [];
        /// <summary>
        /// Refilled from GetTags(false); this is the list behind the FoundTags view and the one
        /// UnselectAllTags walks.
        /// </summary>
        private readonly List<TagHelper> _RegularTags = [];
        /// <summary>
        /// Refilled from GetGroupTags on every tag update.
        /// </summary>
        private readonly List<TagHelper> _GroupTags = [];

        /// <summary>
        /// Backing field of Description; ClearLoadedItem resets it to empty.
        /// </summary>
        private string _Description = "";

        /// <summary>
        /// Search text for the controls toolbox; every change refreshes XamlControlTypeView, whose
        /// filter reads this value.
        /// </summary>
        [ObservableProperty]
        public partial string XamlControlTypeFilterString { get; set; } = "";

        /// <summary>
        /// Grouped is the starting mode; SetGroupDisplayMode and SetListDisplayMode switch between
        /// the two values.
        /// </summary>
        [ObservableProperty]
        public partial CurrentXamlSchemaDisplay CurrentDisplayMode { get; set; } = CurrentXamlSchemaDisplay.Grouped;

        /// <summary>
        /// The order matters here. The views and their filters must exist before the UpdateTags
        /// call at the end, because that call rebuilds _GroupItems and refreshes FoundTags and
        /// XamlGroups. The PropertyChanged handler is attached last.
        /// </summary>
        public XamlSchemasViewModel(DevOpsCache cache, ISchemasTagService schemasTagService, ILocalStorageService localStorageService, IMessageService messageService, ILogger logger, IUnsavedContentStorage contentStorage) : base(cache, messageService, logger, contentStorage, true)
        {
            // Used as the type word in the single-item and all-items save toasts built by
            // OutputStringHelper.
            TypeDescription = "xaml schema";

            _TagService = schemasTagService;
            _LocalStorageService = localStorageService;
            // A change in tag selection changes what the filters accept, so the item view is
            // refreshed.
            schemasTagService.TagSelectionChanged += SchemasTagService_TagSelectionChanged;

            // FoundTags lists the regular tags sorted by their tag text.
            FoundTags = CreateViewSource(_RegularTags, nameof(TagHelper.Tag), ListSortDirection.Ascending);

            IEnumerable<clsSchemaXAML> itemCollection = GetCollection();
            // The view wraps the list instance itself, so RecreateXamlGroups can Clear and
            // AddRange on it and a Refresh shows the result without creating a new view.
            XamlGroups = CollectionViewSource.GetDefaultView(_GroupItems);
            // This sort matches the AlphabeticalWithNonGroupItems mode. It stays in place until
            // InitGroupSortingMode or SwitchGroupSortingMode applies another mode.
            XamlGroups.SortDescriptions.Add(new SortDescription(nameof(XamlSchemaItemBase.OrderKey), ListSortDirection.Ascending));
            XamlGroups.Filter = GroupFilter;

            // The flat list is sorted by sName and shares DoesCurrentFilterApplyToSchema with the
            // grouped view through ItemFilter.
            ItemView = CreateViewSource(itemCollection, nameof(clsSchemaXAML.sName));
            ItemView.Filter = ItemFilter;

            // Toolbox control entries are built from the cache, sorted by Description and narrowed
            // by XamlControlFilter.
            List<XamlToolboxControlItem> xamlControlHelper = XamlControlToolboxHelper.GetControlHelper(cache);
            XamlControlTypeView = CollectionViewSource.GetDefaultView(xamlControlHelper);
            XamlControlTypeView.SortDescriptions.Add(new SortDescription(nameof(XamlToolboxControlItem.Description), ListSortDirection.Ascending));
            XamlControlTypeView.Filter = XamlControlFilter;

            // Replace entries get a sort but no filter, so all of them are always listed.
            List<XamlToolboxReplaceItem> xamlReplaceHelper = XamlReplacesToolboxHelper.GetReplaceHelper(cache);
            XamlReplaceTypeView = CollectionViewSource.GetDefaultView(xamlReplaceHelper);
            XamlReplaceTypeView.SortDescriptions.Add(new SortDescription(nameof(XamlToolboxReplaceItem.Description), ListSortDirection.Ascending));

            // First build of the tag lists and the group list; recreateGroups must be true here
            // because _GroupItems starts empty.
            UpdateTags(recreateGroups: true);
            PropertyChanged += XamlSchemasViewModel_PropertyChanged;
        }

        /// <summary>
        /// Runs after a property has changed. It keeps the toolbox selection panel and the two
        /// toolboxes mutually exclusive, and re-filters the control toolbox on each change of its
        /// search text.
        /// </summary>
        private void XamlSchemasViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(IsToolboxSelectionVisible):
                    // Only opening the selection hides the toolboxes; closing it does not reopen
                    // either of them.
                    if (IsToolboxSelectionVisible)
                    {
                        IsReplacesToolboxVisible = false;
                        IsControlsToolboxVisible = false;
                    }

                    break;
                case nameof(XamlControlTypeFilterString):
                    XamlControlTypeView?.Refresh();
                    break;
            }
        }

        /// <summary>
        /// Rebuilds _GroupItems from the tag service's current state: groups first, then schemas
        /// without group tags. It reads only what the service already computed, so callers update
        /// tags (UpdateAllTags or UpdateTagsForSchema) before calling it.
        /// </summary>
        private void RecreateXamlGroups(bool refreshViewAfterwards = false)
        {
            // Save current visibility state to prevent it from being reset
            //
            Dictionary<string, bool> groupVisibilityDictionary = _GroupItems
               .OfType<XamlSchemaGroup>()
               .ToDictionary(x => x.Header, x => x.AreItemsVisible);

            // The list is emptied before refilling so no group or loose item appears twice.
            _GroupItems.Clear();

            // Add all tags
            //
            List<XamlSchemaGroup> groups = _TagService.GetGroups();

            // Header lookup used only for the restore loop below.
            Dictionary<string, XamlSchemaGroup> groupsDictionary = groups.ToDictionary(x => x.Header, x => x);

            _GroupItems.AddRange(groups);

            // Restore visibility state of all groups
            //
            foreach ((string key, bool value) in groupVisibilityDictionary)
            {
                if (!groupsDictionary.TryGetValue(key, out XamlSchemaGroup? existingGroup)) continue; // Somehow we do not have the key or value, can't restore
                existingGroup.AreItemsVisible = value;
            }

            // Add schemas without tags
            //
            List<clsSchemaXAML>? schemasWithoutTags = _TagService.GetSchemasWithoutGroupTags();

            // A null result ends the rebuild here with only the groups in the list, before the
            // optional refresh at the end.
            if (schemasWithoutTags is null) return;

            if (schemasWithoutTags.Count != 0)
            {
                // Each schema without group tags is wrapped so it can sit in the same list and
                // view as the groups.
                IEnumerable<XamlSchemaItem> items = schemasWithoutTags.Select(x => new XamlSchemaItem(x));

                _GroupItems.AddRange(items);
            }

            // UpdateTags and UpdateTagsForSchema pass false and refresh the view themselves
            // afterwards.
            if (refreshViewAfterwards) XamlGroups?.Refresh();
        }

        /// <summary>
        /// Every view, the include tree and the add, remove and rename paths work on this same
        /// cache list instance.
        /// </summary>
        protected override IEnumerable<clsSchemaXAML> GetCollection()
        {
            return _Cache.CachedSchemaXAML;
        }

        protected override SavableContent GetContentType()
        {
            return SavableContent.XamlSchema;
        }

        /// <summary>
        /// All four base can-execute hooks allow the action for every item.
        /// </summary>
        protected override bool CanChangeDescriptionExecute(clsSchemaXAML item) => true;
        protected override bool CanChangeIdentifierExecute(clsSchemaXAML item) => true;
        protected override bool CanRevertChangesExecute(clsSchemaXAML item) => true;
        protected override bool CanSaveItemExecute(clsSchemaXAML item) => true;

        /// <summary>
        /// Each command property builds a new command object on every read, and every can-execute
        /// predicate here returns true.
        /// </summary>
        public IAsyncRelayCommand AddDebugItemCommand => new CommandAsync(AddDebugItem, () => true);

        public ICommand CreateXamlPreviewCommand => new RelayCommand<clsSchemaXAML>(CreateXamlPreview, _ => true);

        public IAsyncRelayCommand CreateXamlPreviewWithCustomVersionCommand
            => new AsyncRelayCommand<clsSchemaXAML>(CreateXamlPreviewWithCustomVersion, _ => true);

        public IAsyncRelayCommand ShowFullXamlCodeCommand => new AsyncRelayCommand<clsSchemaXAML>(ShowFullXamlCode, _ => true);

        public ICommand UnselectAllTagsCommand => new RelayCommand(UnselectAllTags, () => true);
        public IAsyncRelayCommand ToggleSaveSubMenuCommand => new CommandAsync(ToggleSaveSubMenu, () => true);
        public IAsyncRelayCommand TogglePreviewSubMenuCommand => new CommandAsync(TogglePreviewSubMenu, () => true);

        public IAsyncRelayCommand DisplayIncludeTreeViewCommand => new AsyncRelayCommand<clsSchemaXAML>(DisplayIncludeTreeView, _ => true);

        public IAsyncRelayCommand SetGroupDisplayModeCommand => new CommandAsync(SetGroupDisplayMode, () => true);
        public IAsyncRelayCommand SetListDisplayModeCommand => new CommandAsync(SetListDisplayMode, () => true);
        public IAsyncRelayCommand CollapseAllGroupsCommand => new CommandAsync(CollapseAllGroups, () => true);
        public IAsyncRelayCommand ExpandAllGroupsCommand => new CommandAsync(ExpandAllGroups, () => true);
        public IAsyncRelayCommand InitGroupSortingModeCommand => new CommandAsync(InitGroupSortingMode, () => true);
        public IAsyncRelayCommand SwitchGroupSortingModeCommand => new CommandAsync(SwitchGroupSortingMode, () => true);

        public IAsyncRelayCommand RenameGroupCommand => new AsyncRelayCommand<XamlSchemaItemBase>(RenameGroup, _ => true);
        public IAsyncRelayCommand RemoveGroupOnlyCommand => new AsyncRelayCommand<XamlSchemaItemBase>(RemoveGroupOnly, _ => true);
        public IAsyncRelayCommand RemoveGroupAndAllItemsCommand => new AsyncRelayCommand<XamlSchemaItemBase>(RemoveGroupAndAllItems, _ => true);


        public ICommand ToggleTagBubbleCommand => new RelayCommand(ToggleTagBubble, () => true);

        /// <summary>
        /// These properties expose the live lists that the tag updates clear and refill in place.
        /// </summary>
        public List<TagHelper> AllTags => _AllTags;

        public List<TagHelper> RegularTags => _RegularTags;

        public List<TagHelper> GroupTags => _GroupTags;

        /// <summary>
        /// When the editor changes the text, it is stored as unsaved XAML for the current item and
        /// the flag is raised. While _CurrentlyChangingItem is set, or with no current item,
        /// nothing is stored, so loading an item does not mark it dirty.
        /// </summary>
        public string CurrentEditorText
        {
            get => _CurrentEditorText;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem is not null)
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, Services.UnsavedStorageKeys.Schema.XAML);
                    XAMLSchema_IsUnsaved = true;
                }

                // The store above happens even when the value equals the current one; SetProperty
                // then raises no notification.
                SetProperty(ref _CurrentEditorText, value);
            }
        }

        /// <summary>
        /// Same pattern as CurrentEditorText but under the description key and the
        /// Description_IsUnsaved flag.
        /// </summary>
        public string Description
        {
            get => _Description;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem is not null)
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, Services.UnsavedStorageKeys.Schema.Description);
                    Description_IsUnsaved = true;
                }

                SetProperty(ref _Description, value);
            }
        }

        /// <summary>
        /// The toolbox button is shown exactly when the selection panel is hidden.
        /// </summary>
        public bool IsToolboxButtonVisible => !IsToolboxSelectionVisible;

        protected override bool UpdateCollectionViewAfterImport() => true;

        /// <summary>
        /// The base handler runs first. Unless the message is null, tags and groups are then
        /// rebuilt for the imported schemas and the advanced filter is closed.
        /// </summary>
        protected override void HandleImportHasFinishedMessage(object recipient, ImportHasFinishedMessage message)
        {
            base.HandleImportHasFinishedMessage(recipient, message);

            if (message is null) return;

            UpdateTags(recreateGroups: true);

            IsAdvancedFilterVisible = false;
        }

        protected override bool UpdateCollectionViewOnPackageInstall() => true;

        protected override bool UpdateCollectionViewOnPackageUninstall() => true;

        protected override bool RevertLocalChangesOnPackageInstall() => true;

        /// <summary>
        /// After a package install the base handler runs first; tags and groups are then rebuilt
        /// from the changed cache and the advanced filter is closed.
        /// </summary>
        protected override void HandlePackageHasBeenInstalledMessage(object recipient, PackageHasBeenInstalledMessage message)
        {
            base.HandlePackageHasBeenInstalledMessage(recipient, message);

            UpdateTags(recreateGroups: true);

            IsAdvancedFilterVisible = false;
        }

        /// <summary>
        /// Uninstall follows the same sequence as install: base handler, full tag and group
        /// rebuild, advanced filter closed.
        /// </summary>
        protected override void HandlePackageHasBeenUninstalledMessage(object recipient, PackageHasBeenUninstalledMessage message)
        {
            base.HandlePackageHasBeenUninstalledMessage(recipient, message);

            UpdateTags(recreateGroups: true);

            IsAdvancedFilterVisible = false;
        }

        /// <summary>
        /// Collects both the XAMLS and the XAMARIN entries of the package. A null package, null
        /// install info or null list adds nothing, so the result is empty rather than an exception.
        /// </summary>
        protected override List<PMEntryBase> GetPackageCollection(InstalledPackage package)
        {
            List<PMEntryBase> collection = [];

            collection.AddRange(package?.InstallInfo?.XAMLS ?? []);
            collection.AddRange(package?.InstallInfo?.XAMARIN ?? []);

            return collection;
        }

        /// <summary>
        /// Fills the editor from the item. Whether these assignments also write to unsaved storage
        /// depends on the _CurrentlyChangingItem check in the setters.
        /// </summary>
        protected override async Task SetItemValues(clsSchemaXAML item)
        {
            SetXamlCode(item);
            SetDescription(item);

            await Task.CompletedTask;
        }

        /// <summary>
        /// Prefers the stored unsaved XAML over bXAML and raises the flag when it does. For
        /// example, bXAML "A" with unsaved "B" puts "B" in the editor and sets XAMLSchema_IsUnsaved
        /// to true.
        /// </summary>
        private void SetXamlCode(clsSchemaXAML item)
        {
            string itemCode = item.bXAML;

            if (_ContentStorage.TryGetUnsavedContent(item, Services.UnsavedStorageKeys.Schema.XAML, out string? unsavedItemCode) && unsavedItemCode is not null)
            {
                itemCode = unsavedItemCode;
                XAMLSchema_IsUnsaved = true;
            }

            CurrentEditorText = itemCode;
        }

        /// <summary>
        /// Prefers the stored unsaved description over bez and raises Description_IsUnsaved in that
        /// case, mirroring SetXamlCode.
        /// </summary>
        private void SetDescription(clsSchemaXAML item)
        {
            string itemDescription = item.bez;

            if (_ContentStorage.TryGetUnsavedContent(item, Services.UnsavedStorageKeys.Schema.Description, out string? unsavedItemDescription) &&
                unsavedItemDescription is not null)
            {
                itemDescription = unsavedItemDescription;
                Description_IsUnsaved = true;
            }

            Description = itemDescription;
        }

        /// <summary>
        /// Both editor fields are emptied through their setters, so the setter rules about current
        /// item and _CurrentlyChangingItem apply here too.
        /// </summary>
        protected override void ClearLoadedItem()
        {
            CurrentEditorText = "";
            Description = "";
        }

        /// <summary>
        /// Checks only the current item's two keys. Pending changes on other schemas are not
        /// counted; GetAllUnsavedItems covers those.
        /// </summary>
        public bool HasUnsavedContent()
        {
            if (CurrentItem is null) return false;
            return _ContentStorage.HasUnsavedChange<clsSchemaXAML, string>(CurrentItem, Services.UnsavedStorageKeys.Schema.Description) ||
                   _ContentStorage.HasUnsavedChange<clsSchemaXAML, string>(CurrentItem, Services.UnsavedStorageKeys.Schema.XAML);
        }

        /// <summary>
        /// A single save also refreshes tags, updates an open preview and sends the toast and saved
        /// message.
        /// </summary>
        protected override async Task SaveCurrentItem(clsSchemaXAML item)
        {
            await SaveSingleItem(item, refreshTags: true, updatePreview: true);
        }

        /// <summary>
        /// For each key with a pending value, copies the value onto the schema object and then
        /// drops it from storage. Afterwards HasUnsavedChange is false for both keys of this item.
        /// The flags select the follow-up work so SaveAllItems can batch it.
        /// </summary>
        private async Task SaveSingleItem(clsSchemaXAML? item, bool notify = true, bool refreshTags = true, bool updatePreview = true)
        {
            if (item is null) return;

            // Save XAML
            //
            if (_ContentStorage.HasUnsavedChange<clsSchemaXAML, string>(item, Services.UnsavedStorageKeys.Schema.XAML))
            {
                // The value is read before the revert below, because the revert discards it from
                // storage.
                item.bXAML = _ContentStorage.GetUnsavedContent<string>(item, Services.UnsavedStorageKeys.Schema.XAML, defaultValue: null);

                _ContentStorage.RevertUnsavedContent<clsSchemaXAML, string>(item, Services.UnsavedStorageKeys.Schema.XAML);
            }

            // Save Description
            //
            if (_ContentStorage.HasUnsavedChange<clsSchemaXAML, string>(item, Services.UnsavedStorageKeys.Schema.Description))
            {
                // Same read-then-revert order for the description, written to bez.
                item.bez = _ContentStorage.GetUnsavedContent<string>(item, Services.UnsavedStorageKeys.Schema.Description, defaultValue: null);

                _ContentStorage.RevertUnsavedContent<clsSchemaXAML, string>(item, Services.UnsavedStorageKeys.Schema.Description);
            }

            // Reset view
            //
            await ResetUnsavedFlags();
            // Both editor flags above are cleared regardless of which schema was saved; the
            // schema's own marker is cleared here.
            item.HasUnsavedChanges = false;

            // UpdateTagsForSchema also rebuilds the groups and refreshes both tag-related views.
            if (refreshTags)
                UpdateTagsForSchema(item); // Might have new tags

            // The refresh-only flag lets the receiver update an existing preview instead of
            // opening a new one on every save.
            if (updatePreview)
                OpenPreviewWindow(item, refreshOnlyIfPreviewWindowExists: true);

            if (notify)
            {
                await _MessageService.SendToastMessage(OutputStringHelper.SingleItemSavedMessage(TypeDescription));
                await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.XamlSchema);
            }
        }

        /// <summary>
        /// Saves every pending item quietly, with no tag update, preview or toast. It then does one
        /// full tag and group rebuild and sends one toast and one saved message for the whole
        /// batch.
        /// </summary>
        protected override async Task SaveAllItems()
        {
            List<clsSchemaXAML> unsavedCode = GetAllUnsavedItems();

            foreach (clsSchemaXAML itemWithUnsavedCode in unsavedCode)
            {
                await SaveSingleItem(itemWithUnsavedCode, false, false, false);
            }

            UpdateTags(recreateGroups: true);

            await _MessageService.SendToastMessage(OutputStringHelper.AllItemsSavedMessage(TypeDescription));
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.XamlSchema);
        }

        /// <summary>
        /// Combines the items with unsaved XAML and those with an unsaved description. Distinct,
        /// using the default equality of clsSchemaXAML, drops items listed under both keys. For
        /// example, one item changed in both fields plus one changed only in its description gives
        /// two entries, not three.
        /// </summary>
        private List<clsSchemaXAML> GetAllUnsavedItems()
        {
            List<clsSchemaXAML> unsavedXamlCode = _ContentStorage.GetUnsavedItems<string, clsSchemaXAML>(Services.UnsavedStorageKeys.Schema.XAML);
            List<clsSchemaXAML> unsavedDescriptions = _ContentStorage.GetUnsavedItems<string, clsSchemaXAML>(Services.UnsavedStorageKeys.Schema.Description);

            List<clsSchemaXAML> allUnsavedItems = [];
            allUnsavedItems.AddRange(unsavedXamlCode);
            allUnsavedItems.AddRange(unsavedDescriptions);

            return allUnsavedItems.Distinct().ToList();
        }

        /// <summary>
        /// A null CurrentItem passes through to SaveSingleItem, which returns without doing
        /// anything.
        /// </summary>
        public async Task SaveCurrent()
        {
            await SaveCurrentItem(CurrentItem);
        }

        public async Task SaveAll()
        {
            await SaveAllItems();
        }

        /// <summary>
        /// Drops both pending values from storage only. The editor fields and the unsaved flags are
        /// left to the base class and ResetUnsavedFlags.
        /// </summary>
        protected override async Task RevertItemChanges(clsSchemaXAML item)
        {
            if (item is null) return;

            _ContentStorage.RevertUnsavedContent<clsSchemaXAML, string>(item, Services.UnsavedStorageKeys.Schema.XAML);
            _ContentStorage.RevertUnsavedContent<clsSchemaXAML, string>(item, Services.UnsavedStorageKeys.Schema.Description);

            await Task.CompletedTask;
        }

        protected override async Task ResetUnsavedFlags()
        {
            XAMLSchema_IsUnsaved = false;
            Description_IsUnsaved = false;
            await Task.CompletedTask;
        }

        /// <summary>
        /// Returns at once if an add is already marked as running. Otherwise the dialog must yield
        /// a non-blank name before the typed overload creates and loads the schema. Cancel, invalid
        /// input and a blank name all end without changes.
        /// </summary>
        protected override async Task AddItem()
        {
            try
            {
                if (_CurrentlyAddingItem) return;
                _CurrentlyAddingItem = true;

                NameAndXamlType? xamlNameAndTypeNullable = await AskForXamlNameAndType();
                if (xamlNameAndTypeNullable is null) return;

                NameAndXamlType xamlNameAndType = xamlNameAndTypeNullable;

                string? identifier = xamlNameAndType.Name;
                if (string.IsNullOrWhiteSpace(identifier)) return;

                XamlType xamlType = xamlNameAndType.XamlType;

                await AddItem(identifier, xamlType);
            }
            finally
            {
                _CurrentlyAddingItem = false;
            }
        }

        /// <summary>
        /// Adds the schema, refreshes the flat view so it shows up, and then loads the result of
        /// the add into the editor.
        /// </summary>
        private async Task AddItem(string identifier, XamlType xamlType)
        {
            clsSchemaXAML? newItem = await AddNewItemToCache(identifier, xamlType);
            RefreshItemView();

            await LoadItem(newItem);
        }

        /// <summary>
        /// Turns the three-way dialog result into a nullable: a chosen name and type are returned,
        /// while Cancelled and Invalid both give null.
        /// </summary>
        private async Task<NameAndXamlType?> AskForXamlNameAndType()
        {
            bool wasInvalid = false;
            bool wasCancelled = false;
            NameAndXamlType? selectedType = null;

            // Switch runs exactly one of the three lambdas, matching which case the OneOf holds.
            OneOf<NameAndXamlType, Cancelled, Invalid> dialogResult = await _MessageService.SendXamlTypeSelectionRequest();

            dialogResult.Switch(x =>
                                {
                                    selectedType = x;
                                },
                                _ =>
                                {
                                    wasCancelled = true;
                                },
                                _ =>
                                {
                                    wasInvalid = true;
                                });

            if (wasCancelled)
            {
                return null;
            }

            if (wasInvalid)
            {
                return null;
            }

            return selectedType;
        }

        /// <summary>
        /// Overload for a bare identifier, where the identifier doubles as the description and no
        /// type marker is added.
        /// </summary>
        protected override async Task<clsSchemaXAML?> AddNewItemToCache(string identifier)
        {
            clsSchemaXAML item = new()
                                 {
                                     sName = identifier,
                                     bez = identifier
                                 };

            bool added = await AddNewItemToCache(item);
            return added ? item : null;
        }

        /// <summary>
        /// Adds a type marker to the description and, for Xamarin and Avalonia, a name suffix. The
        /// description is copied before the suffix is added. For example, "Login" with Xamarin
        /// gives sName "Login_XM" and description "Login [xamarin]". "login_xm" keeps its name
        /// because the suffix check ignores case. WPF keeps the name unchanged and only gets "
        /// [wpf]".
        /// </summary>
        private async Task<clsSchemaXAML?> AddNewItemToCache(string identifier, XamlType xamlType)
        {
            string description = identifier;

            switch (xamlType)
            {
                case XamlType.WPFXaml:
                    description += " [wpf]";
                    break;
                case XamlType.Xamarin:
                    if (!identifier.EndsWith("_XM", StringComparison.InvariantCultureIgnoreCase)) identifier += "_XM";
                    description += " [xamarin]";
                    break;
                case XamlType.Avalonia:
                    if (!identifier.EndsWith("_AV", StringComparison.InvariantCultureIgnoreCase)) identifier += "_AV";
                    description += " [avalonia]";
                    break;
            }

            clsSchemaXAML item = new()
                                 {
                                     sName = identifier,
                                     bez = description
                                 };

            bool added = await AddNewItemToCache(item);
            return added ? item : null;
        }

        /// <summary>
        /// Rejects a duplicate identifier first, then a blank one, and notifies the user in either
        /// case. Only after both checks pass is the item added to the cache, its tags computed and
        /// the groups rebuilt with a refresh.
        /// </summary>
        protected override async Task<bool> AddNewItemToCache(clsSchemaXAML item)
        {
            string identifier = item.GetIdentifier();

            bool contains = await CollectionContainsItemWithIdentifier(identifier, sendMessage: true);
            if (contains) return false;

            bool validIdentifier = await IsIdentifierValid(identifier, sendMessage: true);
            if (!validIdentifier) return false;

            _Cache.CachedSchemaXAML.Add(item);

            _TagService.UpdateTagsForSchema(item);
            RecreateXamlGroups(refreshViewAfterwards: true);
            return true;
        }

        /// <summary>
        /// Only null, empty or whitespace names are invalid; for example "  " fails with a
        /// notification when sendMessage is true, while any other text passes.
        /// </summary>
        protected override async Task<bool> IsIdentifierValid(string identifier, bool sendMessage = false)
        {
            bool isValid = !string.IsNullOrWhiteSpace(identifier);

            if (!isValid)
            {
                if (sendMessage) await _MessageService.SendNotification("Schema name is not valid", "Schema name must not be empty");
                return false;
            }

            return true;
        }

        protected override bool CanPasteItemFromClipboardExecute() => true;

        /// <summary>
        /// Pasted schemas keep every copied value unchanged.
        /// </summary>
        protected override void ResetPastedItemValues(clsSchemaXAML item)
        {
        }

        protected override async Task SendItemsHaveBeenSavedMessage()
        {
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.XamlSchema);
        }

        /// <summary>
        /// Removal through the base class always updates tags and groups.
        /// </summary>
        protected override void RemoveItemFromCache(clsSchemaXAML item) => RemoveItemFromCache(item, updateTags: true);

        /// <summary>
        /// With updateTags false the per-item tag and group rebuild is skipped. This lets batch
        /// removals such as RemoveGroupAndAllItems do that work once at the end.
        /// </summary>
        private void RemoveItemFromCache(clsSchemaXAML item, bool updateTags = true)
        {
            _Cache.CachedSchemaXAML.Remove(item);

            if (!updateTags) return;

            _TagService.UpdateAllTags();

            RecreateXamlGroups(refreshViewAfterwards: true);
        }

        /// <summary>
        /// The prompt starts from the unsaved description if one exists. For the loaded item the
        /// new text goes through the Description setter, which stores it and raises the flag. For
        /// any other item it goes straight into storage.
        /// </summary>
        protected override async Task ChangeDescription(clsSchemaXAML item)
        {
            if (item is null) return;

            string description = item.bez;

            if (_ContentStorage.TryGetUnsavedContent(item, Services.UnsavedStorageKeys.Schema.Description, out string? content) && content is not null)
            {
                description = content;
            }

            // For the loaded item, the baseline is the description field rather than the prompt's
            // starting text.
            string oldDescription = IsItemLoaded(item) ? Description : description;
            string newDescription = await AskUserForNewDescription(description);

            // For the loaded item this is compared against the field currently shown in the
            // editor, for another item against its stored or unsaved description.
            if (string.Equals(oldDescription, newDescription)) return;
            if (IsItemLoaded(item))
                Description = newDescription;
            else
                _ContentStorage.StoreUnsavedContent(newDescription, item, Services.UnsavedStorageKeys.Schema.Description);

            // The description text carries tags (see RenameGroup), so the tag lists and groups are
            // rebuilt after a change.
            UpdateTagsForSchema(item);
        }

        /// <summary>
        /// Renaming builds a new schema object instead of editing sName. It refuses a name already
        /// used (ignoring case), copies the fields, moves any pending description and XAML from the
        /// old object to the new one, swaps the objects in the cache and loads the new one.
        /// </summary>
        protected override async Task ChangeIdentifier(clsSchemaXAML item, string newIdentifier)
        {
            if (item is null) return;

            // Pending content is collected only when the old object was marked with unsaved
            // changes.
            bool hadChanges = item.HasUnsavedChanges;

            bool hadUnsavedDescription = false;
            string? unsavedDescription = null;
            bool hadUnsavedSchemaCode = false;
            string? unsavedSchemaCode = null;

            // The name check ignores case, so renaming to "MAIN" fails when a schema named "main"
            // exists.
            if (_Cache.CachedSchemaXAML.Any(x => string.Equals(x.sName, newIdentifier, StringComparison.OrdinalIgnoreCase)))
            {
                await _MessageService.SendNotification("Schema name already exists", $"A schema with the identifier {newIdentifier} already exists");
                return;
            }

            clsSchemaXAML newItem = new()
                                    {
                                        sName = newIdentifier,
                                        bez = item.bez,
                                        bXAML = item.bXAML,
                                        HasUnsavedChanges = item.HasUnsavedChanges,
                                        isStatic = item.isStatic,
                                        myObjectBAML = item.myObjectBAML,
                                    };

            if (hadChanges)
            {
                if (_ContentStorage.TryGetUnsavedContent(item, Services.UnsavedStorageKeys.Schema.Description, out string? content) &&
                    content is not null)
                {
                    hadUnsavedDescription = true;
                    unsavedDescription = content;
                }

                if (_ContentStorage.TryGetUnsavedContent(item, Services.UnsavedStorageKeys.Schema.XAML, out content) && content is not null)
                {
                    hadUnsavedSchemaCode = true;
                    unsavedSchemaCode = content;
                }
            }

            // The old object's storage entries are dropped before it leaves the cache, so nothing
            // stays keyed to the removed object.
            await RevertItemChanges(item);

            _Cache.CachedSchemaXAML.Remove(item);
            // The new object is added at the end of the cache list; the flat view orders it by
            // sName anyway.
            _Cache.CachedSchemaXAML.Add(newItem);

            if (hadChanges)
            {
                if (hadUnsavedDescription && unsavedDescription is not null)
                {
                    _ContentStorage.StoreUnsavedContent(unsavedDescription, newItem, Services.UnsavedStorageKeys.Schema.Description);
                }

                if (hadUnsavedSchemaCode && unsavedSchemaCode is not null)
                {
                    _ContentStorage.StoreUnsavedContent(unsavedSchemaCode, newItem, Services.UnsavedStorageKeys.Schema.XAML);
                }
            }

            // A full rebuild is used because the group entries still wrap the old object.
            UpdateTags(recreateGroups: true);

            RefreshItemView();
            await LoadItem(newItem);
        }

        /// <summary>
        /// Both the flat and the grouped view re-run their filters.
        /// </summary>
        protected override void RefreshFilter()
        {
            ItemView?.Refresh();
            XamlGroups?.Refresh();
        }

        /// <summary>
        /// Anything that is not a schema is hidden from the flat list.
        /// </summary>
        private bool ItemFilter(object item)
        {
            if (item is not clsSchemaXAML schema) return false;

            return DoesCurrentFilterApplyToSchema(schema);
        }

        /// <summary>
        /// Loose schemas pass or fail on their own. A group first filters its children and is shown
        /// only if at least one child passes.
        /// </summary>
        private bool GroupFilter(object item)
        {
            if (item is XamlSchemaItem itemSchema)
                return DoesCurrentFilterApplyToSchema(itemSchema.XamlSchema);

            if (item is not XamlSchemaGroup group)
                return false;

            // Every item in the group needs to test the filter first, before we can display the group itself
            //
            group.ApplyFilter(DoesCurrentFilterApplyToSchema);

            // Items in group are filtered and we only display groups with at least 1 item
            //
            bool groupHasVisibleItems = group.HasVisibleGroupItems;

            // While a search or tag filter is active, a matching group is forced open even if the
            // user collapsed it. With no filter, the user's expansion state is kept.
            if (IsAnyFilterActive() && groupHasVisibleItems)
            {
                group.AreItemsVisible = true;
            }

            return groupHasVisibleItems;
        }

        /// <summary>
        /// A filter counts as active when the search text is not blank or at least one tag is
        /// selected.
        /// </summary>
        private bool IsAnyFilterActive()
        {
            bool regularSearchActive = !string.IsNullOrWhiteSpace(FilterText);

            List<TagHelper> selectedTags = _TagService.GetSelectedTags(true);
            bool hasSelectedTags = selectedTags.Any();

            return regularSearchActive || hasSelectedTags;
        }

        /// <summary>
        /// Schemas whose names start with _GlobalResources or _GlobalStyles are hidden in every
        /// case, even with no filter. Otherwise every active filter must match. For example, with
        /// search "btn" and one selected tag, "BtnMain" without that tag is hidden and "BtnMain"
        /// with it is shown.
        /// </summary>
        private bool DoesCurrentFilterApplyToSchema(clsSchemaXAML schema)
        {
            if (schema.sName.StartsWith("_GlobalResources", StringComparison.OrdinalIgnoreCase)) return false;
            if (schema.sName.StartsWith("_GlobalStyles", StringComparison.OrdinalIgnoreCase)) return false;

            bool regularSearchActive = !string.IsNullOrWhiteSpace(FilterText);
            // The match is computed even when the search is inactive, but it is only used when the
            // search is active.
            bool regularSearchMatches = schema.sName.Contains(FilterText, StringComparison.InvariantCultureIgnoreCase);

            // Filter by tag
            //
            bool tagsAreFiltered = false;
            bool schemaSelectedByTags = false;

            List<TagHelper> selectedTags = _TagService.GetSelectedTags(true);
            tagsAreFiltered = selectedTags.Any();

            // The per-schema tag check runs only when at least one tag is selected.
            if (tagsAreFiltered) schemaSelectedByTags = _TagService.IsSchemaSelectedByTags(schema);

            if (!regularSearchActive && !tagsAreFiltered) return true;                       // When all filters are inactive, show all
            if (regularSearchActive && !regularSearchMatches) return false;  // When the regular search is active
            if (tagsAreFiltered && !schemaSelectedByTags) return false; // When any checkbased tag is selected

            return true;
        }

        /// <summary>
        /// A blank search shows every entry, including objects that are not controls. Otherwise a
        /// control passes if its description, control name, detail description or insert text
        /// contains the search, ignoring case.
        /// </summary>
        private bool XamlControlFilter(object item)
        {
            string filter = XamlControlTypeFilterString;

            if (string.IsNullOrWhiteSpace(filter)) return true;

            if (item is not XamlToolboxControlItem control) return false;

            if (control.Description.Contains(filter, StringComparison.InvariantCultureIgnoreCase)) return true;
            if (control.ControlName.Contains(filter, StringComparison.InvariantCultureIgnoreCase)) return true;
            if (control.DetailDescription.Contains(filter, StringComparison.InvariantCultureIgnoreCase)) return true;
            if (control.InsertText.Contains(filter, StringComparison.InvariantCultureIgnoreCase)) return true;

            return false;
        }

        /// <summary>
        /// Full recompute: the tag service updates all schemas, then the three exposed lists are
        /// refilled in place. The group rebuild, when requested, skips its own refresh because both
        /// views are refreshed at the end.
        /// </summary>
        private void UpdateTags(bool recreateGroups = true)
        {
            _TagService.UpdateAllTags();
            HasXAMLsWithTags = _TagService.HasAnySchemaTags;

            _AllTags.Clear();
            _AllTags.AddRange(_TagService.GetTags(true));

            _RegularTags.Clear();
            _RegularTags.AddRange(_TagService.GetTags(false));

            _GroupTags.Clear();
            _GroupTags.AddRange(_TagService.GetGroupTags());

            if (recreateGroups) RecreateXamlGroups(refreshViewAfterwards: false);

            FoundTags?.Refresh();
            XamlGroups?.Refresh();
        }

        /// <summary>
        /// Same sequence as UpdateTags, except the tag service recomputes only the given schema
        /// before the lists are refilled.
        /// </summary>
        private void UpdateTagsForSchema(clsSchemaXAML item, bool recreateGroups = true)
        {
            _TagService.UpdateTagsForSchema(item);
            HasXAMLsWithTags = _TagService.HasAnySchemaTags;

            _AllTags.Clear();
            _AllTags.AddRange(_TagService.GetTags(true));

            _RegularTags.Clear();
            _RegularTags.AddRange(_TagService.GetTags(false));

            _GroupTags.Clear();
            _GroupTags.AddRange(_TagService.GetGroupTags());

            if (recreateGroups) RecreateXamlGroups(refreshViewAfterwards: false);

            FoundTags?.Refresh();
            XamlGroups?.Refresh();
        }

        /// <summary>
        /// The argument is not used; any selection change leads to the same refresh.
        /// </summary>
        private void SchemasTagService_TagSelectionChanged(object? sender, TagHelper e)
        {
            RefreshItemView();
        }

        /// <summary>
        /// Only regular tags are deselected; entries in _GroupTags keep their selection.
        /// </summary>
        private void UnselectAllTags()
        {
            foreach (TagHelper tag in _RegularTags)
            {
                tag.IsSelected = false;
            }
        }

        /// <summary>
        /// Not a true toggle: an open saving menu stays open. Otherwise all submenus are closed
        /// before this one opens, so at most one is visible.
        /// </summary>
        private async Task ToggleSaveSubMenu()
        {
            if (IsSavingSubMenuVisible) return;
            ResetAllSubMenus();
            IsSavingSubMenuVisible = true;
            await Task.CompletedTask;
        }

        /// <summary>
        /// Same rule as the saving submenu: an open preview menu stays open, otherwise the other
        /// menus close first.
        /// </summary>
        private async Task TogglePreviewSubMenu()
        {
            if (IsPreviewSubMenuVisible) return;
            ResetAllSubMenus();
            IsPreviewSubMenuVisible = true;
            await Task.CompletedTask;
        }

        private void ResetAllSubMenus()
        {
            IsSavingSubMenuVisible = false;
            IsPreviewSubMenuVisible = false;
        }

        /// <summary>
        /// A null item or a null name does nothing; failures while opening are logged rather than
        /// passed to the command.
        /// </summary>
        private void CreateXamlPreview(clsSchemaXAML item)
        {
            try
            {
                if (item is null) return;

                string? schemaName = item.sName;
                if (schemaName is null) return;

                OpenPreviewWindow(item);
            }
            catch (Exception ex)
            {
                _Logger?.LogError(ex);
            }
        }

        /// <summary>
        /// System.Version.TryParse needs at least major and minor, so "8.1" and "8.1.2" parse while
        /// "8" fails with a toast. Any dialog result other than text input ends silently.
        /// </summary>
        private async Task CreateXamlPreviewWithCustomVersion(clsSchemaXAML item)
        {
            try
            {
                if (item is null) return;
                if (item.sName is null) return;

                string title = "Enter version";
                string message = "Please enter a version for the preview (at least major.minor)";
                string cueBanner = "";

                InputDialogResult dialogResult = await _MessageService.SendUserInputRequest(message, title, cueBanner);
                if (dialogResult.IsT0)
                {
                    string dialogVersion = dialogResult.AsT0;

                    if (!System.Version.TryParse(dialogVersion, out System.Version? parsedVersion))
                    {
                        await ShowToast($"Failed to parse '{dialogVersion}' to version");
                        return;
                    }

                    OpenPreviewWindow(item, customVersion: parsedVersion);
                }
            }
            catch (Exception ex)
            {
                _Logger?.LogError(ex);
            }
        }

        /// <summary>
        /// Everything the preview window needs travels in the message: the schema, the refresh-only
        /// flag and an optional version, where null means no custom version.
        /// </summary>
        private void OpenPreviewWindow(clsSchemaXAML schema, bool refreshOnlyIfPreviewWindowExists = false, System.Version? customVersion = null)
        {
            try
            {
                IMessenger messenger = _MessageService.GetMessenger();
                OpenXamlPreviewWindowMessage message = new(schema, refreshOnlyIfPreviewWindowExists, customVersion);
                messenger.Send(message);
            }
            catch (Exception ex)
            {
                _Logger?.LogError(ex);
            }
        }

        /// <summary>
        /// Unlike the other preview messages, this one is awaited, so the command keeps running
        /// until the receiver's asynchronous reply completes.
        /// </summary>
        private async Task ShowFullXamlCode(clsSchemaXAML item)
        {
            try
            {
                if (item is null) return;

                string? schemaName = item.sName;
                if (schemaName is null) return;

                IMessenger messenger = _MessageService.GetMessenger();
                OpenFullXamlCodeWindowMessageAsync message = new(item);
                await messenger.Send(message);
            }
            catch (Exception ex)
            {
                _Logger?.LogError(ex);
            }
        }

        /// <summary>
        /// ToList passes a copy of the cached schemas along with the chosen root schema, so later
        /// cache changes do not alter the list the receiver works on.
        /// </summary>
        private async Task DisplayIncludeTreeView(clsSchemaXAML? item)
        {
            try
            {
                if (item is null) return;

                List<clsSchemaXAML> schemas = GetCollection().ToList();

                IMessenger messenger = _MessageService.GetMessenger();
                OpenXamlIncludeTreeViewMessage message = new(schemas, item);
                messenger.Send(message);

                await Task.CompletedTask;
            }
            catch (Exception ex)
            {
                _Logger?.LogError(ex);
            }

            await Task.CompletedTask;
        }

        /// <summary>
        /// Only the display mode value changes; both views stay alive and keep their filters.
        /// </summary>
        private async Task SetGroupDisplayMode()
        {
            CurrentDisplayMode = CurrentXamlSchemaDisplay.Grouped;
            await Task.CompletedTask;
        }

        private async Task SetListDisplayMode()
        {
            CurrentDisplayMode = CurrentXamlSchemaDisplay.List;
            await Task.CompletedTask;
        }

        /// <summary>
        /// The collapsed state is stored on each group object, so RecreateXamlGroups carries it
        /// over by header. An active filter still reopens matching groups on the next refresh.
        /// </summary>
        private async Task CollapseAllGroups()
        {
            foreach (XamlSchemaGroup group in _GroupItems.OfType<XamlSchemaGroup>())
            {
                group.AreItemsVisible = false;
            }

            XamlGroups?.Refresh();
            await Task.CompletedTask;
        }

        /// <summary>
        /// Opens every group; like collapsing, the state is kept across rebuilds by header.
        /// </summary>
        private async Task ExpandAllGroups()
        {
            foreach (XamlSchemaGroup group in _GroupItems.OfType<XamlSchemaGroup>())
            {
                group.AreItemsVisible = true;
            }

            XamlGroups?.Refresh();
            await Task.CompletedTask;
        }

        /// <summary>
        /// Reads the stored sort as an int, with 0 when nothing is stored. A value not defined in
        /// XamlGroupSortingMode falls back to AlphabeticalWithNonGroupItems. Applying the mode
        /// writes it back to storage because storeSettingInDB keeps its default.
        /// </summary>
        private async Task InitGroupSortingMode()
        {
            if (_GroupSortingsInitialised) return;

            int storedGroupSorting = await _LocalStorageService.GetStoredIntSetting(nameof(SettingsBase.XamlSchemasGroupSortingMode), 0);

            XamlGroupSortingMode castedStoredGroupSorting = (XamlGroupSortingMode)storedGroupSorting;
            XamlGroupSortingMode resultMode = XamlGroupSortingMode.AlphabeticalWithNonGroupItems;
            if (Enum.IsDefined(castedStoredGroupSorting)) resultMode = castedStoredGroupSorting;

            UpdateGroupSortings(resultMode);
            _GroupSortingsInitialised = true;
        }

        /// <summary>
        /// Moves to the next member of the enum in the order Enum.GetValues returns, wrapping from
        /// last to first. With three members, index 2 goes to (2 + 1) % 3 = 0. If GetEnumIndex
        /// gives -1, the mode stays unchanged and a debug line is logged.
        /// </summary>
        private async Task SwitchGroupSortingMode()
        {
            XamlGroupSortingMode currentMode = GroupSortingMode;
            XamlGroupSortingMode[] allEnumValues = Enum.GetValues<XamlGroupSortingMode>();

            int modeIndex = currentMode.GetEnumIndex();
            if (modeIndex == -1)
            {
                _Logger.LogDebug($"Invalid enum value {currentMode} for enum type {typeof(XamlGroupSortingMode).Name}");
                return;
            }

            int nextModeIndex = (modeIndex + 1) % allEnumValues.Length;

            XamlGroupSortingMode nextMode = allEnumValues[nextModeIndex];

            UpdateGroupSortings(nextMode);
            await Task.CompletedTask;
        }

        /// <summary>
        /// Declared async void. The sort, refresh and property update happen synchronously before
        /// the first await, and only the storage write runs after the caller has moved on.
        /// </summary>
        private async void UpdateGroupSortings(XamlGroupSortingMode mode, bool storeSettingInDB = true)
        {
            ICollectionView? groupView = XamlGroups;
            if (groupView is null) return;

            // The sort is rebuilt from scratch for each mode, so sort descriptions from a previous
            // mode never carry over.
            groupView.SortDescriptions.Clear();

            switch (mode)
            {
                case XamlGroupSortingMode.AlphabeticalWithNonGroupItems:
                    groupView.SortDescriptions.Add(new SortDescription(nameof(XamlSchemaItemBase.OrderKey), ListSortDirection.Ascending));
                    break;
                case XamlGroupSortingMode.GroupsFirst:
                    // IsGroup descending puts true before false, so groups come first; OrderKey
                    // then orders the entries within each part.
                    groupView.SortDescriptions.Add(new SortDescription(nameof(XamlSchemaItemBase.IsGroup), ListSortDirection.Descending));
                    groupView.SortDescriptions.Add(new SortDescription(nameof(XamlSchemaItemBase.OrderKey), ListSortDirection.Ascending));
                    break;
                case XamlGroupSortingMode.GroupsLast:
                    // IsGroup ascending puts loose schemas before the groups.
                    groupView.SortDescriptions.Add(new SortDescription(nameof(XamlSchemaItemBase.IsGroup), ListSortDirection.Ascending));
                    groupView.SortDescriptions.Add(new SortDescription(nameof(XamlSchemaItemBase.OrderKey), ListSortDirection.Ascending));
                    break;
            }

            groupView.Refresh();
            GroupSortingMode = mode;

            if (storeSettingInDB)
                await _LocalStorageService.StoreIntSetting(nameof(SettingsBase.XamlSchemasGroupSortingMode), (int)mode);
        }

        /// <summary>
        /// Renames a group by editing the member descriptions. For each schema, the old tag is
        /// removed from its current description (the unsaved one if present) and the new tag is
        /// appended, all stored as unsaved content. For example, the answer "UI" becomes "#UI" and
        /// is appended as "[#UI]", while "#UI" is kept as typed.
        /// </summary>
        private async Task RenameGroup(XamlSchemaItemBase? baseItem)
        {
            if (baseItem is not XamlSchemaGroup item) return;

            if (item is null) return;
            string? tag = item.TagHelper?.Tag;
            if (tag is null) return;

            // A null answer means the dialog was dismissed and ends the rename without changes.
            string? response = await AskUserForInput($"Please enter a new group name for group {item.Header}", "Enter new group name");
            if (response is null) return;

            if (string.IsNullOrWhiteSpace(response))
            {
                await ShowToast($"Group name cannot be empty");
                return;
            }

            // Only the first character is checked for "#", so "#UI" is left as is and "UI" gets
            // the prefix.
            string sanitizedGroupName = string.Equals(response.Substring(0, 1), "#") ? response : "#" + response;

            string groupTag = "[" + sanitizedGroupName + "]";

            ObservableCollection<XamlSchemaItem> groupItems = item.GroupItems;

            foreach (XamlSchemaItem groupItem in groupItems)
            {
                clsSchemaXAML schema = groupItem.XamlSchema;

                string schemaDescription = schema.bez;

                if (_ContentStorage.TryGetUnsavedContent(schema, Services.UnsavedStorageKeys.Schema.Description, out string? unsavedDescription) &&
                    unsavedDescription is not null)
                {
                    schemaDescription = unsavedDescription;
                }

                string descriptionWithRemovedTag = SchemaTags.RemoveTagIfExists(schemaDescription, tag);

                string newDescription = descriptionWithRemovedTag;

                // Avoids a second copy of the tag when the schema already has the target group,
                // for example after an earlier rename to the same name.
                if (!_TagService.HasSchemaTag(schema, sanitizedGroupName))
                {
                    newDescription += groupTag;
                }

                // The new descriptions stay pending until a save applies them.
                _ContentStorage.StoreUnsavedContent(newDescription, schema, Services.UnsavedStorageKeys.Schema.Description);
            }
        }

        /// <summary>
        /// Dissolves the group by stripping its tag from each member's current description as
        /// unsaved content; the schemas themselves stay in the cache.
        /// </summary>
        private async Task RemoveGroupOnly(XamlSchemaItemBase? baseItem)
        {
            if (baseItem is not XamlSchemaGroup item) return;

            if (item is null) return;
            string? tag = item.TagHelper?.Tag;
            if (tag is null) return;

            ObservableCollection<XamlSchemaItem> groupItems = item.GroupItems;

            foreach (XamlSchemaItem groupItem in groupItems)
            {
                clsSchemaXAML schema = groupItem.XamlSchema;

                string schemaDescription = schema.bez;

                if (_ContentStorage.TryGetUnsavedContent(schema, Services.UnsavedStorageKeys.Schema.Description, out string? unsavedDescription) &&
                    unsavedDescription is not null)
                {
                    schemaDescription = unsavedDescription;
                }

                string descriptionWithRemovedTag = SchemaTags.RemoveTagIfExists(schemaDescription, tag);

                _ContentStorage.StoreUnsavedContent(descriptionWithRemovedTag, schema, Services.UnsavedStorageKeys.Schema.Description);
            }

            await Task.CompletedTask;
        }

        /// <summary>
        /// Deletes every member schema from the cache with per-item tag updates turned off. It then
        /// refreshes the flat view and runs one tag update and one group rebuild for the whole
        /// batch.
        /// </summary>
        private async Task RemoveGroupAndAllItems(XamlSchemaItemBase? baseItem)
        {
            if (baseItem is not XamlSchemaGroup item) return;

            if (item is null) return;
            string? tag = item.TagHelper?.Tag;
            if (tag is null) return;

            ObservableCollection<XamlSchemaItem> groupItems = item.GroupItems;

            foreach (XamlSchemaItem groupItem in groupItems)
            {
                clsSchemaXAML schema = groupItem.XamlSchema;
                RemoveItemFromCache(schema, updateTags: false);
            }

            RefreshItemView();

            _TagService.UpdateAllTags();
            RecreateXamlGroups(refreshViewAfterwards: true);

            await Task.CompletedTask;
        }

        /// <summary>
        /// Closing only lowers the flag. Opening sends the current item's description (the unsaved
        /// one if present) and the full tag list to the bubble's receiver, and does nothing when no
        /// item is loaded. This method never raises IsTagBubbleOpen itself.
        /// </summary>
        private void ToggleTagBubble()
        {
            if (IsTagBubbleOpen)
            {
                IsTagBubbleOpen = false;
            }
            else
            {
                clsSchemaXAML? schema = CurrentItem;
                if (schema is null) return;

                string schemaDescription = schema.bez;

                if (_ContentStorage.TryGetUnsavedContent(schema, Services.UnsavedStorageKeys.Schema.Description, out string? itemDescription) &&
                    itemDescription is not null)
                    schemaDescription = itemDescription;

                var tags = _TagService.GetTags(true);

                IMessenger messenger = _MessageService.GetMessenger();
                OpenTagBubbleMessage message = new(schemaDescription, tags);
                messenger.Send(message);
            }
        }

        /// <summary>
        /// Unregisters the base class's message handlers.
        /// </summary>
        public void CleanUp()
        {
            UnregisterMessageHandler();
        }

        /// <summary>
        /// Creates a new flat view over the current cache collection instead of refreshing the old
        /// one, reattaches the filter, and then rebuilds tags and groups before refreshing.
        /// </summary>
        public void UpdateListView()
        {
            IEnumerable<clsSchemaXAML> itemCollection = GetCollection();

            ItemView = CreateViewSource(itemCollection, nameof(clsSchemaXAML.sName));
            ItemView.Filter = ItemFilter;

            _TagService.UpdateAllTags();

            RecreateXamlGroups(refreshViewAfterwards: true);

            ItemView.Refresh();
        }

        /// <summary>
        /// Exposes only the add-item debug command.
        /// </summary>
        public Dictionary<DebugCommandType, ICommand> GetDebugCommands()
        {
            return new Dictionary<DebugCommandType, ICommand>
                   {
                       { DebugCommandType.AddItem, AddDebugItemCommand },
                   };
        }

        /// <summary>
        /// A fresh GUID string gives a non-blank identifier that is unique for the debug schema.
        /// </summary>
        private async Task AddDebugItem()
        {
            string identifier = Guid.NewGuid().ToString();
            await AddItem(identifier);
        }
    }
}
