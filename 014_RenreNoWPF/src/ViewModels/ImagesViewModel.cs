/*
 * Manages the cached images. It shows a bitmap, its dimensions and an editable description for the
 * selected image. Description edits are kept in _ContentStorage per image under the key
 * "Description" until a save copies them into Bez. Selecting an image first makes sure its bitmap
 * is in memory, then fills the display fields. New images enter the cache only through a file
 * upload. When an installed package contains images, every pending description is dropped and
 * every in-memory bitmap is released.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using PelroVan.WPF.Business;
using RenreNo.WPF.Business;
using RenreNo.WPF.Business.Visual;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using System.Windows.Media.Imaging;
using ICleanUp = SiMon_Classes.ICleanUp;

namespace RenreNo.WPF.ViewModels;

public partial class ImagesViewModel : DevOpsCollectionViewModel<clsBilder>, ICanSaveAll, ICanSave, ICanSaveCurrent
{
    /// <summary>
    /// Used by UploadImage to read image binaries from disk and store them.
    /// </summary>
    private readonly ILocalStorageService _LocalStorageService;

    [ObservableProperty]
    private BitmapImage? _CurrentImage;
    
    [ObservableProperty]
    private string? _DimensionInformation;

    [ObservableProperty]
    private bool _Description_IsUnsaved;

    [ObservableProperty]
    private bool _IsSavingSubMenuVisible;
    
    private string _Description = "";
    
    public ImagesViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger,
        ILocalStorageService localStorageService, IUnsavedContentStorage contentStorage) : base(cache, messageService, logger, contentStorage, true)
    {
        _LocalStorageService = localStorageService;
        TypeDescription = "image";
        
        ItemView = CreateViewSource(GetCollection(), nameof(clsBilder.Orgname));
        // string.Contains(string) is ordinal and case-sensitive, so a filter of "Logo" does not
        // match "logo.png".
        ItemView.Filter = image => image is clsBilder bilder && bilder.Orgname.Contains(FilterText);
    }
    
    protected override IEnumerable<clsBilder> GetCollection() => _Cache.CachedImages;

    /// <summary>
    /// A new command instance is created on each access. Its can-execute delegate is always true.
    /// </summary>
    public IAsyncRelayCommand ToggleSaveSubMenuCommand => new AsyncRelayCommand(ToggleSaveSubMenu, () => true);
    
    protected override bool CanChangeDescriptionExecute(clsBilder item) => true;

    protected override bool CanRevertChangesExecute(clsBilder item) => true;
    
    protected override bool CanSaveItemExecute(clsBilder item) => true;
    
    protected override SavableContent GetContentType() => SavableContent.Image;

    protected override bool UpdateCollectionViewOnPackageInstall() => true;

    protected override bool UpdateCollectionViewOnPackageUninstall() => true;
    
    public string Description
    {
        get => _Description;
        set
        {
            // Values written while an item is being switched to, or with nothing selected, are not
            // recorded as user edits.
            if (_CurrentlyChangingItem == false && CurrentItem is not null)
            {
                _ContentStorage.StoreUnsavedContent(value, CurrentItem, nameof(Description));
                Description_IsUnsaved = true;
            }
            SetProperty(ref _Description, value);
        }
    }
    
    /// <summary>
    /// The prompt starts from the pending unsaved description if there is one, otherwise from Bez.
    /// For example, with Bez "A" and a pending "B" on an item that is not loaded, the user sees
    /// "B". Answering "B" changes nothing. Answering "C" stores "C" as the pending value. A loaded
    /// item goes through the Description setter instead, which also stores the value and sets the
    /// unsaved flag.
    /// </summary>
    protected override async Task ChangeDescription(clsBilder item)
    {
        if (item is null) return;
        string description = item.Bez;
        if (_ContentStorage.TryGetUnsavedContent<string>(item,  nameof(Description), out string? content))
        {
            if (content is not null)
            {
                description = content;
            }
        }
        string? oldDescription = IsItemLoaded(item) ? Description : description;
        string? newDescription = await AskUserForNewDescription(description);
            
        // string.Equals treats two nulls as equal and null as unequal to any text.
        if (string.Equals(oldDescription, newDescription)) return;
        if (IsItemLoaded(item)) Description = newDescription;
        else _ContentStorage.StoreUnsavedContent(newDescription, item, nameof(Description));
    }
    
    /// <summary>
    /// The new keyword hides the base member, so a call made through a base-class reference runs
    /// the base version instead.
    /// </summary>
    public new async Task SaveAll()
    {
        await SaveAllItems();
    }
    
    /// <summary>
    /// Each item is saved without its own notification, and one toast and one saved message follow.
    /// Both are sent even when nothing was unsaved.
    /// </summary>
    protected override async Task SaveAllItems()
    {
        foreach (clsBilder unsavedItem in GetAllUnsavedItems())
        {
            await SaveSingleItem(unsavedItem, false);
        }
        
        await _MessageService.SendToastMessage(OutputStringHelper.AllItemsSavedMessage(TypeDescription));
        await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Image);
    }

    private List<clsBilder> GetAllUnsavedItems()
    {
        // Only pending descriptions count as unsaved. Distinct then drops repeated items.
        List<clsBilder> firstUnsavedCollection = _ContentStorage.GetUnsavedItems<string, clsBilder>(nameof(Description));
        List<clsBilder> unsavedCollection = [];
        
        unsavedCollection.AddRange(firstUnsavedCollection);
        return unsavedCollection.Distinct().ToList();
    }

    /// <summary>
    /// Only the current item is checked, not the whole collection.
    /// </summary>
    public new bool HasUnsavedContent()
    {
        if (CurrentItem is null) return false;
        return _ContentStorage.HasUnsavedChange<clsBilder, string>(CurrentItem, nameof(Description));
    }
    
    public new async Task SaveCurrent()
    {
        await SaveCurrentItem(CurrentItem);
    }
    
    protected override async Task SaveCurrentItem(clsBilder item)
    {
        await SaveSingleItem(item);
    }

    /// <summary>
    /// A pending description is copied into Bez and then removed from storage, so a second save
    /// finds nothing to copy. SaveAllItems passes notify as false to avoid one message per item.
    /// </summary>
    private async Task SaveSingleItem(clsBilder item, bool notify = true)
    {
        if (item is null) return;
        
        if (_ContentStorage.HasUnsavedChange<clsBilder, string>(item, nameof(Description)))
        {
            item.Bez = _ContentStorage.GetUnsavedContent<string>(item,  nameof(Description), null); 
            _ContentStorage.RevertUnsavedContent<clsBilder, string>(item, nameof(Description));
        }
        
        // Clears the editor's unsaved flag and the item's HasUnsavedChanges, whether or not a
        // description was pending.
        await ResetUnsavedFlags();
        item.HasUnsavedChanges = false;
        
        if (notify)
        {
            await _MessageService.SendToastMessage(OutputStringHelper.SingleItemSavedMessage(TypeDescription));
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Image);
        }
    }

    protected override async Task RevertItemChanges(clsBilder item)
    {
        if (item is null) return;
        // Discards the pending description only. Bez is left as it was last saved.
        _ContentStorage.RevertUnsavedContent<clsBilder, string>(item,  nameof(Description));
        await Task.CompletedTask;
    }

    protected override async Task ResetUnsavedFlags()
    {
        Description_IsUnsaved = false;
        await Task.CompletedTask;
    }
    
    protected override async Task BeforeLoadItemCommand(clsBilder item)
    {
        // The bitmap is loaded only if it is not already in memory, so selecting the same image
        // again reuses it.
        if (item.LoadedImage is not BitmapImage)
        {
            ImageMemoryLoader.LoadImageIfNecessary(item);
        }
        await Task.CompletedTask;
    }

    protected override void ClearLoadedItem()
    {
        CurrentImage = null;
        DimensionInformation = "";
        Description = "";
    }

    protected override async Task SetItemValues(clsBilder item)
    {
        // If the bitmap still is not available after BeforeLoadItemCommand, the error is logged
        // and no display field is set.
        if (item.LoadedImage is not BitmapImage bitmap)
        {
            _Logger.LogError(new Exception("Cannot load image item " + item.Orgname));
            return;
        }   
        
        CurrentImage = bitmap;
        DimensionInformation = item.Dimensions ?? "";
        SetDescription(item); 
        await Task.CompletedTask;    
    }

    /// <summary>
    /// A pending description takes precedence over Bez and turns the unsaved flag back on when it
    /// is shown.
    /// </summary>
    private void SetDescription(clsBilder item)
    {
        string description = item.Bez;
        if (_ContentStorage.TryGetUnsavedContent<string>(item,  nameof(Description), out string? content))
        {
            if (content is not null)
            {
                description = content;
                Description_IsUnsaved = true;
            }
        }
        Description = description;  
    }
    
    protected override async Task AddItem()
    {
        await UploadImage();
    }
    
    /// <summary>
    /// The identifier-based add overloads yield null and false, so images are added only by
    /// UploadImage.
    /// </summary>
    protected override Task<clsBilder> AddNewItemToCache(string identifier) => Task.FromResult<clsBilder>(null!);

    protected override Task<bool> AddNewItemToCache(clsBilder item) => Task.FromResult(false);
    
    /// <summary>
    /// Shows a busy message, asks for image files, and then handles each chosen path in turn. For
    /// each path it builds an image named after the file, for example "logo.png" from a full path,
    /// loads its binaries, stores them under networkname, and adds the image to the cache. The
    /// finally block always sends the saved message and clears the busy state, even if the upload
    /// fails or no file was chosen.
    /// </summary>
    private async Task UploadImage()
    {
        try
        {
            string? cachedTDB = _Cache.TDB;
            // A null, empty or whitespace-only TDB becomes "".
            string networkname = string.IsNullOrWhiteSpace(cachedTDB) ? "" : cachedTDB;
            _MessageService.SendBusyMessage(true, "Uploading images", localID: _Cache.Identifier);
        
            List<string> filesToUpload = await GetFilePathInput("Image Files (*.jpg, *.jpeg, *.jpe, *.jfif, *.png) | *.jpg; *.jpeg; *.jpe; *.jfif; *.png");
        
            foreach (string filePath in filesToUpload)
            {
                clsBilder image = new()
                {
                    Orgname = Path.GetFileName(filePath)
                };
        
                await _LocalStorageService.LoadLocalImageBinaries(image, filePath);
                await _LocalStorageService.StoreLocalImageBinaries(networkname, image);
                _Cache.CachedImages.Add(image);
            }
        
            RefreshItemView(true);
        }
        finally
        {
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Image);
            _MessageService.SendBusyMessage(false);
        }
    }
    
    protected override void RemoveItemFromCache(clsBilder item)
    {
        _Cache.CachedImages.Remove(item);
    }
    
    /// <summary>
    /// The base handler runs first. A null InstallInfo or Images makes the Count comparison false,
    /// so the method returns early. Otherwise every image loses its pending description and its
    /// bitmap, and the next selection reloads the bitmap through BeforeLoadItemCommand.
    /// </summary>
    protected override async void HandlePackageHasBeenInstalledMessage(object recipient, PackageHasBeenInstalledMessage message)
    {
        base.HandlePackageHasBeenInstalledMessage(recipient, message);
        
        clsPaketBeschreibung? packageInstallInfo = message.Package.InstallInfo;
        bool imagesWereInstalled = packageInstallInfo?.Images?.Count > 0;
        if (imagesWereInstalled == false) return;
            
        ClearLoadedItem();
        foreach (clsBilder image in GetCollection())
        {
            await RevertItemChanges(image);
            image.LoadedImage = null;
        }
    }
    
    /// <summary>
    /// This only opens the menu. If the saving submenu is already visible, the call does nothing.
    /// </summary>
    private async Task ToggleSaveSubMenu()
    {
        if (IsSavingSubMenuVisible)
            return;

        ResetAllSubMenus();
        IsSavingSubMenuVisible = true;
        await Task.CompletedTask;
    }

    /// <summary>
    /// Hides every submenu before one is shown, so at most one is open at a time.
    /// </summary>
    private void ResetAllSubMenus()
    {
        IsSavingSubMenuVisible = false;
    }
}
