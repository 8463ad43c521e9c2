/*
 * Keeps editor pages only in memory, in AvailablePages. Nothing is loaded or stored, because
 * LoadPages and StorePagesConfiguration complete immediately. Pages are added through
 * AddNewMacroEditorPage and removed either by reference or by header name.
 */
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using SiMon_Common.MacroEditor.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;

namespace SiMon_Common.MacroEditor.Services;

public class MemoryPageService : IPageService
{
    public ObservableCollection<EditorPage> AvailablePages { get; } = new();
    public ObservableCollection<EditorPage> UnlistedPages { get; } = new();

    /// <summary>
    /// Returns false for a null page. Unless the caller says duplicates were already checked, it
    /// also returns false when a page with the same PageHeader is already listed. The description
    /// and cache are replaced only when non-null arguments are passed.
    /// </summary>
    public async Task<bool> AddNewMacroEditorPage(EditorPage item, EditorItemCache itemCache, bool isAlreadyCheckedForDuplicates = false, string? pageDescription = null)
    {
        if (item == null)
            return false;

        if (!isAlreadyCheckedForDuplicates && AvailablePages.Any(x=>x.PageHeader == item.PageHeader))
            return false;

        if (pageDescription != null)
            item.PageDescription = pageDescription;

        if (itemCache != null)
            item.LoadedCache = itemCache;

        AvailablePages.Add(item);

        await Task.CompletedTask;
        return true;
    }

    public async Task<EditorPage> CreatePage()
    {
        await Task.CompletedTask;
        return new EditorPage();
    }

    public async Task LoadPages()
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// Contains no await, so the removal runs synchronously. Removing a page that is not in the
    /// list changes nothing.
    /// </summary>
    public async Task RemovePage(EditorPage page)
    {
        AvailablePages.Remove(page);
    }

    public async Task StorePagesConfiguration()
    {
        await Task.CompletedTask;
    }

    public async Task<bool> TryRemoveMacroEditorPageByName(string macroEditorPageName)
    {
        // Only the first page with a matching header is removed.
        var foundPage = AvailablePages.FirstOrDefault(x => x.PageHeader == macroEditorPageName);
        if (foundPage == null)
            return false;

        await RemovePage(foundPage);
        return true;
    }
}
