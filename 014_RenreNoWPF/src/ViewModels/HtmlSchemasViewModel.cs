/*
 * Lists the cached HTML schemas and shows the bHTML of the selected one in an editor text
 * property. Adding and removing are turned off through the two can-execute overrides. The cache
 * add and remove overrides still update CachedSchemaHTML directly for any caller that reaches
 * them. Clearing the loaded item empties the editor text.
 */
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using ICleanUp = SiMon_Classes.ICleanUp;

namespace RenreNo.WPF.ViewModels;

public class HtmlSchemasViewModel : DevOpsCollectionViewModel<clsWWWSchema>
{
    private string _CurrentEditorText = "";
    
    public HtmlSchemasViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger,
        IUnsavedContentStorage contentStorage) : base(cache, messageService, logger, contentStorage, true)
    {
        TypeDescription = "html schema";
        // nameof yields just "sName", so only that property name is passed on, whatever type is
        // named inside nameof.
        ItemView = CreateViewSource(GetCollection(), nameof(clsDataKonfig.sName));
    }
    
    protected override IEnumerable<clsWWWSchema> GetCollection() => _Cache.CachedSchemaHTML;
    
    protected override SavableContent GetContentType() => SavableContent.HtmlSchema;

    public string CurrentEditorText
    {
        get => _CurrentEditorText;
        set => SetProperty(ref _CurrentEditorText, value);
    }

    protected override void ClearLoadedItem()
    {
        CurrentEditorText = "";
    }

    protected override async Task SetItemValues(clsWWWSchema item)
    {
        // The text comes straight from the item. Nothing is written back here.
        CurrentEditorText = item.bHTML;
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Both return false, so the add and remove commands never run for HTML schemas.
    /// </summary>
    protected override bool CanAddNewItemExecute() => false;
    
    protected override bool CanRemoveItemExecute(clsWWWSchema item) => false;

    /// <summary>
    /// The item overload always reports true, so this always returns the new item and never null.
    /// </summary>
    protected override async Task<clsWWWSchema> AddNewItemToCache(string identifier)
    {
        var item = new clsWWWSchema();
        item.SetIdentifier(identifier);
        return await AddNewItemToCache(item) ? item : null;
    }

    protected override Task<bool> AddNewItemToCache(clsWWWSchema item)
    {
        // Adds to the shared cache list with no duplicate check.
        _Cache.CachedSchemaHTML.Add(item);
        return Task.FromResult(true);
    }

    protected override void RemoveItemFromCache(clsWWWSchema item) => _Cache.CachedSchemaHTML.Remove(item);
}
