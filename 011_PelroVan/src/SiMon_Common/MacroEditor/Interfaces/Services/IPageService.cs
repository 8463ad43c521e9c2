/*
 * Manages editor pages. It creates and loads pages, exposes listed and unlisted pages, adds a page
 * together with its item cache, removes pages by name or by object, and stores the page
 * configuration. Adding a page and removing one by name report success as a bool.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using System.Collections.ObjectModel;
using System.Threading.Tasks;

namespace SiMon_Common.MacroEditor.Interfaces.Services
{
    public interface IPageService
    {
        ObservableCollection<EditorPage> AvailablePages { get; }
        ObservableCollection<EditorPage> UnlistedPages { get; }

        Task<EditorPage> CreatePage();

        Task LoadPages();

        Task<bool> AddNewMacroEditorPage(EditorPage item,
                                         EditorItemCache itemCache,
                                         bool isAlreadyCheckedForDuplicates = false,
                                         string pageDescription = null);

        Task<bool> TryRemoveMacroEditorPageByName(string macroEditorPageName);

        Task StorePagesConfiguration();

        Task RemovePage(EditorPage page);
    }
}
