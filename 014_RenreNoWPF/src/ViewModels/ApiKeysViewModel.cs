/*
 * Edits the cached API keys one at a time and keeps unsaved input per key and per field in a
 * content store, so edits survive switching between keys until they are saved or reverted. Each
 * bound property setter records its value in that store against the current item. SetItemValues
 * reloads the properties from the store, or from the item when nothing is stored. Saving passes
 * each stored field to the base class helper with a setter onto the item, then clears the
 * per-field flags; SaveAll first gathers every item with any stored field. The store key for the
 * active state is the literal "IsKeyActive", and every method here must use it alike.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using RenreNo.WPF.Business.Visual;
using SiMon_Classes;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace RenreNo.WPF.ViewModels;

public partial class ApiKeysViewModel : DevOpsCollectionViewModel<clsApiKey>, ICanSaveCurrent, ICanSaveAll
{
    /// <summary>
    /// Builds the view from the keys held in the cache at construction time, passing Description as
    /// the property name to CreateViewSource, and filters it through ApiKeyFilter.
    /// </summary>
    public ApiKeysViewModel(DevOpsCache cache,
                            IMessageService messageService,
                            ILogger logger,
                            IUnsavedContentStorage contentStorage,
                            bool activateFilter = true) : base(cache, messageService, logger, contentStorage, activateFilter)
    {
        this.TypeDescription = "Api keys";

        IEnumerable<clsApiKey> apiKeys = this.GetCollection();
        this.ItemView = this.CreateViewSource(apiKeys, nameof(clsApiKey.Description));
        this.ItemView.Filter = this.ApiKeyFilter;
    }

    /// <summary>
    /// Both commands are enabled for any item, including one without stored edits.
    /// </summary>
    protected override bool CanRevertChangesExecute(clsApiKey item) => true;
    protected override bool CanSaveItemExecute(clsApiKey item) => true;

    private string _CurrentKey = string.Empty;
    /// <summary>
    /// Like the other editable properties below, the setter records the value in the content store
    /// under the current item and the field name, and raises the matching unsaved flag. While
    /// _CurrentlyChangingItem is set, or no item is selected, it only updates the backing field, so
    /// values loaded for display are not recorded as edits.
    /// </summary>
    public string CurrentKey
    {
        get => this._CurrentKey;
        set
        {
            if (!this._CurrentlyChangingItem && this.CurrentItem != null )
            {
                this._ContentStorage.StoreUnsavedContent<string, clsApiKey>( value, this.CurrentItem, nameof(clsApiKey.Key) );
                this.CurrentKeyIsUnsaved = true;
            }

            this.SetProperty( ref this._CurrentKey, value);
        }
    }

    private string _CurrentDescription = string.Empty;
    public string CurrentDescription
    {
        get => this._CurrentDescription;
        set
        {
            if (!this._CurrentlyChangingItem && this.CurrentItem != null )
            {
                this._ContentStorage.StoreUnsavedContent<string, clsApiKey>( value, this.CurrentItem, nameof(clsApiKey.Description) );
                this.CurrentDescriptionIsUnsaved = true;
            }

            this.SetProperty(ref this._CurrentDescription, value);
        }
    }

    private DateTime _ValidFrom;
    public DateTime ValidFrom
    {
        get => this._ValidFrom;
        set
        {
            if (!this._CurrentlyChangingItem && this.CurrentItem != null )
            {
                this._ContentStorage.StoreUnsavedContent<DateTime, clsApiKey>( value, this.CurrentItem, nameof(clsApiKey.ValidFrom) );
                this.ValidFromIsUnsaved = true;
            }

            this.SetProperty( ref this._ValidFrom, value);
        }
    }

    private DateTime _ValidTo;
    public DateTime ValidTo
    {
        get => this._ValidTo;
        set
        {
            if (!this._CurrentlyChangingItem && this.CurrentItem != null )
            {
                this._ContentStorage.StoreUnsavedContent<DateTime, clsApiKey>( value, this.CurrentItem, nameof(clsApiKey.ValidTo) );
                this.ValidToIsUnsaved = true;
            }

            this.SetProperty( ref this._ValidTo, value);
        }
    }

    private bool _IsKeyActive;
    /// <summary>
    /// The store key is the literal "IsKeyActive" rather than a nameof, because the item's own
    /// property is IsActive. SetIsKeyActive, HasUnsavedContent, GetAllUnsavedItems, SaveSingleItem
    /// and RevertItemChanges use the same string and must stay in step with it.
    /// </summary>
    public bool IsKeyActive
    {
        get => this._IsKeyActive;
        set
        {
            if (!this._CurrentlyChangingItem && this.CurrentItem != null )
            {
                this._ContentStorage.StoreUnsavedContent<bool, clsApiKey>( value, this.CurrentItem, "IsKeyActive" );
                this.IsKeyActiveIsUnsaved = true;
            }

            this.SetProperty(ref this._IsKeyActive, value);
        }
    }


    /// <summary>
    /// Generated observable flags, one per editable field, mark which inputs differ from the saved
    /// item; ResetUnsavedFlags clears all six.
    /// </summary>
    [ObservableProperty] private bool _IsKeyActiveIsUnsaved;

    private int _Access;
    public int Access
    {
        get => this._Access;
        set
        {
            if (!this._CurrentlyChangingItem && this.CurrentItem != null )
            {
                this._ContentStorage.StoreUnsavedContent<int, clsApiKey>( value, this.CurrentItem, nameof(clsApiKey.Access) );
                this.AccessIsUnsaved = true;
            }

            this.SetProperty(ref this._Access, value);
        }
    }

    [ObservableProperty] private bool _AccessIsUnsaved;

    [ObservableProperty] private bool _CurrentKeyIsUnsaved;

    [ObservableProperty] private bool _CurrentDescriptionIsUnsaved;

    [ObservableProperty] private bool _ValidFromIsUnsaved;

    [ObservableProperty] private bool _ValidToIsUnsaved;
    
    /// <summary>
    /// Loads each field from the stored unsaved value when one exists and from the item otherwise,
    /// setting that field's flag in the first case; flags of fields without stored values are not
    /// cleared here.
    /// </summary>
    protected override async Task SetItemValues( clsApiKey item )
    {
        this.SetDescription(item);
        this.SetKey(item);

        await SetIsKeyActive(item);
        await SetAccess(item);
        await SetValidFrom(item);
        await SetValidTo(item);
        
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// A stored null counts as no edit, so the item's Description is shown. Assigning through the
    /// property setter stores the value again unless _CurrentlyChangingItem is set.
    /// </summary>
    private void SetDescription( clsApiKey item )
    {
        string description = item.Description;
        if ( this._ContentStorage.TryGetUnsavedContent( item, nameof(item.Description), out string unsavedContent ) && unsavedContent != null )
        {
            description = unsavedContent;
            this.CurrentDescriptionIsUnsaved = true;
        }

        this.CurrentDescription = description;
    }
    
    private void SetKey( clsApiKey item )
    {
        string key = item.Key;
        if ( this._ContentStorage.TryGetUnsavedContent(item, nameof(clsApiKey.Key), out string unsavedContent) && unsavedContent != null )
        {
            key = unsavedContent;
            this.CurrentKeyIsUnsaved = true;
        }

        this.CurrentKey = key;
    }

    /// <summary>
    /// The store is read as int?, so an absent entry shows as no value. For example, with a stored
    /// 3 and item.Access 1, the property shows 3 and AccessIsUnsaved becomes true.
    /// </summary>
    private async Task SetAccess( clsApiKey item )
    {
        int access = item.Access;
        if ( this._ContentStorage.TryGetUnsavedContent(item, nameof(clsApiKey.Access), out int? unsavedContent) && unsavedContent.HasValue )
        {
            access = unsavedContent.Value;
            this.AccessIsUnsaved = true;
        }

        this.Access = access;
        await Task.CompletedTask;
    }

    /// <summary>
    /// Reads the store under "IsKeyActive" but falls back to the item's IsActive.
    /// </summary>
    private async Task SetIsKeyActive( clsApiKey item )
    {
        bool accessIsActive = item.IsActive;
        if ( this._ContentStorage.TryGetUnsavedContent(item, "IsKeyActive", out bool? unsavedContent) && unsavedContent.HasValue )
        {
            accessIsActive = unsavedContent.Value;
            this.IsKeyActiveIsUnsaved = true;
        }

        this.IsKeyActive = accessIsActive;
        await Task.CompletedTask;
    }

    private async Task SetValidFrom( clsApiKey item )
    {
        DateTime validFrom = item.ValidFrom;
        if ( this._ContentStorage.TryGetUnsavedContent(item, nameof(clsApiKey.ValidFrom), out DateTime? unsavedContent) && unsavedContent.HasValue )
        {
            validFrom = unsavedContent.Value;
            this.ValidFromIsUnsaved = true;
        }

        this.ValidFrom = validFrom;
        await Task.CompletedTask;
    }

    private async Task SetValidTo( clsApiKey item )
    {
        DateTime validTo = item.ValidTo;
        if ( this._ContentStorage.TryGetUnsavedContent(item, nameof(clsApiKey.ValidTo), out DateTime? unsavedContent) && unsavedContent.HasValue )
        {
            validTo = unsavedContent.Value;
            this.ValidToIsUnsaved = true;
        }

        this.ValidTo = validTo;
        await Task.CompletedTask;
    }


    /// <summary>
    /// Checks only the current item, field by field, and stops at the first field with an unsaved
    /// change; with no current item it reports false.
    /// </summary>
    public bool HasUnsavedContent()
    {
        if ( this.CurrentItem == null ) return false;
        
        bool hasUnsavedContent = this._ContentStorage.HasUnsavedChange<clsApiKey, string>( this.CurrentItem, nameof(clsApiKey.Description) );
        if (!hasUnsavedContent)
            hasUnsavedContent = this._ContentStorage.HasUnsavedChange<clsApiKey, string>( this.CurrentItem, nameof(clsApiKey.Key) );
        if (!hasUnsavedContent)
            hasUnsavedContent = this._ContentStorage.HasUnsavedChange<clsApiKey, bool>( this.CurrentItem, "IsKeyActive" );
        if (!hasUnsavedContent)
            hasUnsavedContent = this._ContentStorage.HasUnsavedChange<clsApiKey, int>( this.CurrentItem, nameof(clsApiKey.Access) );
        if (!hasUnsavedContent)
            hasUnsavedContent = this._ContentStorage.HasUnsavedChange<clsApiKey,DateTime>( this.CurrentItem, nameof(clsApiKey.ValidTo) );
        if (!hasUnsavedContent)
            hasUnsavedContent = this._ContentStorage.HasUnsavedChange<clsApiKey, DateTime>( this.CurrentItem, nameof(clsApiKey.ValidFrom) );
        
        return hasUnsavedContent;
    }

    public async Task SaveCurrent()
    {
        await this.SaveCurrentItem(this.CurrentItem);
    }

    public async Task SaveAll()
    {
        await this.SaveAllItems();
    }
    
    /// <summary>
    /// Saves each item returned by GetAllUnsavedItems without its own notification, then sends one
    /// toast and one saved message for the content type. Both messages go out even when no item had
    /// edits.
    /// </summary>
    protected override async Task SaveAllItems()
    {
        foreach ( clsApiKey apiKey in this.GetAllUnsavedItems() )
            await this.SaveSingleItem( apiKey, false );
        
        await this._MessageService.SendToastMessage( OutputStringHelper.AllItemsSavedMessage( this.TypeDescription ) );
        await this._MessageService.SendItemsHaveBeenSavedMessage( this.GetContentType() );
    }

    /// <summary>
    /// Collects the items with a stored value in any of the six fields. An item edited in several
    /// fields appears in several lists, so after nulls are dropped Distinct removes the repeats.
    /// For example, an item with Key and Access edits is listed twice and saved once.
    /// </summary>
    private List<clsApiKey> GetAllUnsavedItems()
    {
        List<clsApiKey> keyUnsavedItems = this._ContentStorage.GetUnsavedItems<string, clsApiKey>( nameof(clsApiKey.Key) );
        List<clsApiKey> descUnsavedItems = this._ContentStorage.GetUnsavedItems<string, clsApiKey>( nameof(clsApiKey.Description) );
        List<clsApiKey> validToUnsavedItems = this._ContentStorage.GetUnsavedItems<DateTime, clsApiKey>( nameof(clsApiKey.ValidTo) );
        List<clsApiKey> validFromUnsavedItems = this._ContentStorage.GetUnsavedItems<DateTime, clsApiKey>( nameof(clsApiKey.ValidFrom) );
        List<clsApiKey> accessUnsavedItems = this._ContentStorage.GetUnsavedItems<bool, clsApiKey>( "IsKeyActive" );
        List<clsApiKey> activeUnsavedItems = this._ContentStorage.GetUnsavedItems<int, clsApiKey>( nameof(clsApiKey.Access) );

        List<clsApiKey> unsavedItems = new();
        unsavedItems.AddRange( keyUnsavedItems );
        unsavedItems.AddRange( descUnsavedItems );
        unsavedItems.AddRange( validToUnsavedItems );
        unsavedItems.AddRange( validFromUnsavedItems );
        unsavedItems.AddRange( accessUnsavedItems );
        unsavedItems.AddRange( activeUnsavedItems );

        return unsavedItems.Where( x => x != null ).Distinct().ToList();
    }

    protected override async Task SaveCurrentItem(clsApiKey item)
    {
        await this.SaveSingleItem( item );
    }

    /// <summary>
    /// Passes each field's store key, with a setter that writes the value onto the item, to
    /// SetValueFromContentStorageAndRevert with removeUnsavedChangesFlag false. The item's
    /// HasUnsavedChanges is then cleared once after all six fields. A null item is ignored.
    /// SaveAllItems passes notify false so the batch sends a single message.
    /// </summary>
    private async Task SaveSingleItem( clsApiKey item, bool notify = true )
    {
        if ( item == null ) return;

        this.SetValueFromContentStorageAndRevert<string>( item, x => item.Key = x, nameof(clsApiKey.Key), removeUnsavedChangesFlag: false);
        this.SetValueFromContentStorageAndRevert<string>( item, x => item.Description = x, nameof(clsApiKey.Description), removeUnsavedChangesFlag: false);
        this.SetValueFromContentStorageAndRevert<DateTime>( item, x => item.ValidTo = x, nameof(clsApiKey.ValidTo), removeUnsavedChangesFlag: false);
        this.SetValueFromContentStorageAndRevert<DateTime>( item, x => item.ValidFrom = x, nameof(clsApiKey.ValidFrom), removeUnsavedChangesFlag: false);
        this.SetValueFromContentStorageAndRevert<bool>( item, x => item.IsActive = x, "IsKeyActive", removeUnsavedChangesFlag: false);
        this.SetValueFromContentStorageAndRevert<int>( item, x => item.Access = x, nameof(clsApiKey.Access), removeUnsavedChangesFlag: false);
        // Clears the view model's field flags, which the setters raise for the current item.
        await this.ResetUnsavedFlags();
        item.HasUnsavedChanges = false;
        
        if (notify)
        {
            await this._MessageService.SendToastMessage( OutputStringHelper.SingleItemSavedMessage( this.TypeDescription ) );
            await this._MessageService.SendItemsHaveBeenSavedMessage( this.GetContentType() );
        }
    }
    
    /// <summary>
    /// Reverts the stored entry of each of the six fields for the item, passing
    /// removeUnsavedChangesFlag false each time; a null item is ignored.
    /// </summary>
    protected override async Task RevertItemChanges( clsApiKey item )
    {
        if ( item == null ) return;

        this._ContentStorage.RevertUnsavedContent<clsApiKey,string>( item, nameof(clsApiKey.Description), removeUnsavedChangesFlag: false );
        this._ContentStorage.RevertUnsavedContent<clsApiKey,string>( item, nameof(clsApiKey.ValidTo), removeUnsavedChangesFlag: false );
        this._ContentStorage.RevertUnsavedContent<clsApiKey,string>( item, nameof(clsApiKey.ValidFrom), removeUnsavedChangesFlag: false );
        this._ContentStorage.RevertUnsavedContent<clsApiKey,string>( item, nameof(clsApiKey.Key), removeUnsavedChangesFlag: false );
        this._ContentStorage.RevertUnsavedContent<clsApiKey,string>( item, nameof(clsApiKey.Access), removeUnsavedChangesFlag: false );
        this._ContentStorage.RevertUnsavedContent<clsApiKey,string>( item, "IsKeyActive", removeUnsavedChangesFlag: false );
        
        await Task.CompletedTask;
    }
    
    protected override async Task ResetUnsavedFlags()
    {
        this.IsKeyActiveIsUnsaved = false;
        this.CurrentDescriptionIsUnsaved = false;
        this.ValidFromIsUnsaved = false;
        this.ValidToIsUnsaved = false;
        this.AccessIsUnsaved = false;
        this.CurrentKeyIsUnsaved = false;
        
        await Task.CompletedTask;
    }

    /// <summary>
    /// Creates an active key named by identifier, with an empty description, a new GUID string as
    /// key value, and a validity from the start of the current UTC day to the same date one year
    /// later. It returns null when the cache add reports failure.
    /// </summary>
    protected override async Task<clsApiKey> AddNewItemToCache( string identifier )
    {
        DateTime today = DateTime.UtcNow.Date;
        clsApiKey item = new()
        {
            IsActive = true,
            SName = identifier,
            Description = string.Empty,
            ValidFrom = today,
            ValidTo = today.AddYears(1),
            Key = Guid.NewGuid().ToString()
        };

        bool added = await this.AddNewItemToCache( item );
        return added ? item : null;
    }
    
    /// <summary>
    /// Appends to the cache list with no duplicate check and reports success.
    /// </summary>
    protected override async Task<bool> AddNewItemToCache( clsApiKey item )
    {
        this._Cache.CachedApiKeys.Add( item );
        await Task.CompletedTask;
        return true;
    }

    protected override IEnumerable<clsApiKey> GetCollection()
    {
        return this.Cache.CachedApiKeys;
    }

    protected override SavableContent GetContentType()
    {
        return SavableContent.ApiKeys;
    }

    protected override void RemoveItemFromCache(clsApiKey item)
    {
        this._Cache.CachedApiKeys.Remove(item);
    }

    /// <summary>
    /// Generates UpdateKeyValueCommand. The new GUID goes through the CurrentKey setter, so with an
    /// item selected it is stored as an unsaved key edit, not written to the item.
    /// </summary>
    [RelayCommand]
    private void UpdateKeyValue()
    {
        this.CurrentKey = Guid.NewGuid().ToString();
    }

    /// <summary>
    /// Accepts every clsApiKey and rejects any other object, so the filter hides nothing of the key
    /// collection.
    /// </summary>
    private bool ApiKeyFilter(object item)
    {
        if ( item is not clsApiKey theKey ) return false;
        return true;
    }
}
