/*
 * Keeps an observable list of editor pages and a second list of page configurations that no listed
 * page refers to. The page list is stored as a JSON PageConfiguration in one data configuration,
 * looked up by MacroPageConfigName. LoadPages must run first: it finds or creates that
 * configuration, caches it in _EditorPagesDK and fills AvailablePages, and StorePagesConfiguration
 * does nothing while that cache is empty. Adding a page settles duplicate headers through dialogs,
 * reuses or creates the page's own configuration holding the serialized item cache, then rewrites
 * the stored list. Derived classes supply how configurations are added, saved and pushed, and how
 * toasts appear.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using Newtonsoft.Json;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_Common;
using SiMon_Common.Interfaces;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.MacroEditor.Interfaces.Services;
using SiMon_Common.ReturnValues;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;


namespace PelroVan.WPF.MacroEditorV2.Services
{
    /// <summary>
    /// Derived classes implement the four abstract members; everything else here calls them for
    /// persistence and user feedback.
    /// </summary>
    public abstract class PageService : ObservableObject, IPageService
    {
        /// <summary>
        /// Order here is the stored order, since StorePagesConfiguration serializes this collection
        /// as it stands; adding or removing without storing is not persisted.
        /// </summary>
        public ObservableCollection<EditorPage> AvailablePages { get; } = new();
        /// <summary>
        /// Rebuilt from scratch by UpdateUnlistedPages after each load or store.
        /// </summary>
        public ObservableCollection<EditorPage> UnlistedPages { get; } = new();

        protected readonly clsCacheBase _Cache;
        protected readonly IActivityLogService _ActivityLogService;
        protected readonly IDataKonfigNameService _DataKonfigNameService;
        protected readonly ISimonDialogService _DialogService;
        protected readonly IMessenger _Messenger;
        protected readonly ILogger _Logger;
        protected readonly IEditorMacroSNameGenerator _SNameGenerator;
        protected readonly IEditorItemCacheLoadingService _CacheLoadingService;

        /// <summary>
        /// Set only after a successful fill, so a failed load is retried on the next LoadPages
        /// call, while a successful one is never repeated.
        /// </summary>
        private bool _PagesHaveBeenLoaded = false;
        /// <summary>
        /// Assigned once in LoadPages; the ValueChanged handler is attached only when this is first
        /// set, so it is subscribed a single time.
        /// </summary>
        private clsDataKonfig _EditorPagesDK = null;

        protected PageService(clsCacheBase cache,
                              IActivityLogService activityLogService,
                              IDataKonfigNameService dataKonfigNameService,
                              ISimonDialogService dialogService,
                              IMessenger messenger,
                              ILogger logger,
                              IEditorMacroSNameGenerator sNameGenerator,
                              IEditorItemCacheLoadingService cacheLoadingService)
        {
            _Cache = cache;
            _ActivityLogService = activityLogService;
            _DataKonfigNameService = dataKonfigNameService;
            _DialogService = dialogService;
            _Messenger = messenger;
            _Logger = logger;
            _SNameGenerator = sNameGenerator;
            _CacheLoadingService = cacheLoadingService;
        }


        #region Abstract Methods
        public abstract Task AddDataKonfig(clsDataKonfig dk);
        public abstract Task NotifyDataKonfigsHaveBeenSaved();
        public abstract Task PushDataKonfigs(List<clsDataKonfig> dks, object value, bool pushImmediately = false);
        public abstract Task ShowToastMessage(string message);
        #endregion

        /// <summary>
        /// Key used for every lookup of the page list in the cache dictionary.
        /// </summary>
        private static string MacroPageConfigName => "xNetMacroEditorPages";

        /// <summary>
        /// Returns null on cancel, invalid input or a blank name; the new page is not added to
        /// AvailablePages here, which is left to AddNewMacroEditorPage.
        /// </summary>
        public async Task<EditorPage> CreatePage()
        {
            // Get page header name from user
            InputDialogResult result = await _DialogService.SendUserInputRequest("Enter a header name for the new page: ",
                                                                                  "Please enter page name",
                                                                                  "");

            // Show feedback to the user to the process
            Task resultTask = result.Match(identifier => Task.CompletedTask,
                                           cancelled => ShowToastMessage("Cancelled"),
                                           invalid => ShowToastMessage("Invalid input"));
            // The toast is awaited first; for a valid name the match yields an already completed
            // task.
            await resultTask.ConfigureAwait(false);

            // TryPickT0 succeeds only for the entered-name case, so cancelled and invalid results
            // end here with null.
            if (result.TryPickT0(out string pageName, out var _) == false) { return null; }

            return await AddNewPage(pageName);
        }

        private async Task<EditorPage> AddNewPage(string pageHeader)
        {
            // The dialog can return whitespace, which is rejected here with its own toast.
            if (string.IsNullOrWhiteSpace(pageHeader))
            {
                await ShowToastMessage("Page name can not be empty");
                return null;
            }

            EditorPage nPage = EditorPage.Create(pageHeader, "");

            return nPage;
        }

        public async Task LoadPages()
        {
            if (_EditorPagesDK is null)
            {
                // TryFindPagesDK creates and saves a default configuration when none is cached, so
                // this is null only if that path returns null.
                _EditorPagesDK = await TryFindPagesDK();
                
                if (_EditorPagesDK is null)
                {
                    Trace.TraceInformation("Editor pages dk not found");
                    return;
                }

                // The handler only traces; a changed value does not reload the pages.
                _EditorPagesDK.ValueChanged += EditorPagesDK_ValueChanged;
            }

            if (_PagesHaveBeenLoaded) { return; }

            // On failure the flag stays false, but the cached configuration is kept, so a retry
            // skips straight to filling.
            bool pagesCouldBeLoaded = await FillPagesCollectionBasedOnConfiguration();
            if (!pagesCouldBeLoaded)
            {
                Trace.TraceInformation("Pages could not be loaded");
                return;
            }
            
            // Runs after AvailablePages is filled, because unlisted pages are those its entries do
            // not reference.
            UpdateUnlistedPages();

            _PagesHaveBeenLoaded = true;
        }

        private void EditorPagesDK_ValueChanged(object sender, PropertyChangedEventArgs e)
        {
            Trace.TraceInformation("Page dk changed its value");
        }

        private void SendActivity(string text, MessagePriority priority = MessagePriority.Default)
        {
            var activityMessage = new AddMessageToEditorActivityMessage(text, priority: priority);
            _Messenger.Send(activityMessage);
        }

        /// <summary>
        /// Reads the page list again from the cache dictionary by name rather than from
        /// _EditorPagesDK, and returns false when it is absent.
        /// </summary>
        private async Task<bool> FillPagesCollectionBasedOnConfiguration()
        {
            if (!_Cache.NewDKCacheDictionary.TryGetValue(MacroPageConfigName, out var pageConfigurationDK) 
                || pageConfigurationDK is null)
            {
                return false;
            }

            PageConfiguration deserializedPageConfiguration;
            try
            {
                // A parse failure is reported as an error activity message and logged, and leaves
                // AvailablePages untouched.
                deserializedPageConfiguration = JsonConvert.DeserializeObject<PageConfiguration>(pageConfigurationDK.LastValue);
            }
            catch (Exception ex)
            {
                SendActivity(ex.Message, MessagePriority.Error);
                _Logger.LogError(ex);
                return false;
            }

            if (deserializedPageConfiguration is null) { return false; }

            // Cleared only after parsing succeeded; each page's content is loaded in turn,
            // awaiting one before adding the next.
            AvailablePages.Clear();
            foreach (EditorPage editorPage in deserializedPageConfiguration.Pages)
            {
                AvailablePages.Add(editorPage);
                await _CacheLoadingService.LoadPageContent(editorPage, true, true);
            }

            return true;
        }

        /// <summary>
        /// Returns the cached configuration if present; otherwise builds a default one, registers
        /// it and notifies that configurations were saved.
        /// </summary>
        internal async Task<clsDataKonfig> TryFindPagesDK()
        {
            string dkname = MacroPageConfigName;
            if (!_Cache.NewDKCacheDictionary.TryGetValue(dkname, out var pagesDK) || pagesDK is null)
            {
                _ActivityLogService.AddToActivityLog("Pages datakonfig does not exist, trying to create it");
                pagesDK = CreatePagesDK();

                await AddDataKonfig(pagesDK);
                await NotifyDataKonfigsHaveBeenSaved();
            }

            return pagesDK;
        }

        /// <summary>
        /// The initial value is a serialized empty PageConfiguration, so a later deserialization
        /// yields an object with no pages rather than null.
        /// </summary>
        internal static clsDataKonfig CreatePagesDK()
        {
            string dkName = MacroPageConfigName;

            var pageConfigForDK = new PageConfiguration();

            string initDataString = JsonConvert.SerializeObject(pageConfigForDK);

            var pagesDK = new clsDataKonfig()
            {
                sName = dkName,
                bez = dkName,
                valuetyp = clsDataKonfig.DataKonfigTyp._nix,
                LastValue = initDataString,
                history = 1,
                MaxHistoryCount = 0
            };

            return pagesDK;
        }

        /// <summary>
        /// Flow: settle duplicate header, prepare the item cache, reuse or create the page's
        /// configuration, push its value, add the page and store the page list. Returns false for a
        /// null item or when the user abandons renaming.
        /// </summary>
        public async Task<bool> AddNewMacroEditorPage(EditorPage item, 
                                                EditorItemCache itemCache,
                                                bool isAlreadyCheckedForDuplicates = false,
                                                string pageDescription = null)
        {
            if (item is null) { return false; }
            // A null cache is replaced by an empty one so there is still a value to serialize and
            // push.
            if (itemCache is null) { itemCache = new(); }

            if (!isAlreadyCheckedForDuplicates)
            {
                // May rename the item through dialogs before anything is created.
                bool shouldContinue = await HandlePageWithSameName(item);
                if (!shouldContinue) { return false; }
            }

            // Runs before serialization so the stored JSON includes the changes made for import.
            itemCache.UpdateCacheForImport(_Cache, _Logger, _SNameGenerator);

            string pageDKsName = item.ConfigDatakonfigSName;
            string initValue = JsonConvert.SerializeObject(itemCache);

            // A configuration already cached under this sName is reused as is; the new value still
            // reaches it through the push below.
            if (!_Cache.NewDKCacheDictionary.TryGetValue(pageDKsName, out var editorPageDK) || editorPageDK is null)
            {
                editorPageDK = new clsDataKonfig()
                {
                    sName = pageDKsName,
                    bez = pageDescription ?? pageDKsName,
                    valuetyp = clsDataKonfig.DataKonfigTyp._nix,
                    LastValue = initValue
                };

                await AddDataKonfig(editorPageDK);
            }

            item.ConfigDK = editorPageDK;

            await NotifyDataKonfigsHaveBeenSaved();

            // Pushed without immediate flag, after the save notification.
            await PushDataKonfigs([editorPageDK], initValue, pushImmediately: false);
            // Added only after its configuration is attached, then the whole list is rewritten by
            // StorePagesConfiguration.
            AvailablePages?.Add(item);

            await StorePagesConfiguration();

            return true;
        }

        /// <summary>
        /// Header comparison is ordinal and case sensitive: with a page "Main", a new page "main"
        /// passes unchanged. Returns false when the user cancels; a blank entry shows a toast and
        /// asks again, and a name still taken asks again.
        /// </summary>
        private async Task<bool> HandlePageWithSameName(EditorPage item)
        {
            string pageName = item.PageHeader;
            var pageWithSameName = AvailablePages.FirstOrDefault(x => string.Equals(x.PageHeader, pageName));
            if (pageWithSameName is null) { return true; }

            bool pageNameExists = true;
            string pageNameResult;
            while (pageNameExists)
            {
                pageNameResult = await GetUserInput($"A page with the name {pageName} already exists, please provide a different name",
                                                    "Page name already exists",
                                                    item.PageHeader);
                pageName = pageNameResult;
                if (pageName is null)
                {
                    return false;
                }

                if (string.IsNullOrWhiteSpace(pageName))
                {
                    await ShowToastMessage("Page name must have a value");
                    continue;
                }

                pageWithSameName = AvailablePages.FirstOrDefault(x => string.Equals(x.PageHeader, pageName));
                if (pageWithSameName is null) { pageNameExists = false; }
            }

            // The header is changed only once a free name was found.
            item.PageHeader = pageName;

            return true;
        }

        /// <summary>
        /// Returns null for invalid input without a toast and for cancel with one.
        /// ConfigureAwait(true) resumes on the captured context before the toast is shown.
        /// </summary>
        protected async Task<string> GetUserInput(string message, string title = "", string suggestion = "")
        {
            string identifier = null;
            bool operationCancelled = false;
            bool operationInvalid = false;

            InputDialogResult result = await _DialogService.SendUserInputRequest(message, title, suggestion).ConfigureAwait(true);
            result.Switch(input => { identifier = input; },
                          (cancelled) => { operationCancelled = true; },
                          (invalid) => { operationInvalid = true; });

            if (operationInvalid) { return null; }

            if (operationCancelled)
            {
                await ShowToastMessage("Operation cancelled");
                return null;
            }

            return identifier;
        }

        /// <summary>
        /// Copies the current pages into a fresh PageConfiguration and pushes its JSON; returns
        /// silently if LoadPages never cached the page-list configuration.
        /// </summary>
        public async Task StorePagesConfiguration()
        {
            var pages = AvailablePages;
            clsDataKonfig pagesDK = _EditorPagesDK;
            if (pagesDK is null) { return; }

            var dataItem = new PageConfiguration();
            foreach (EditorPage item in pages)
            {
                dataItem.Pages.Add(item);
            }

            string pagesDataString = JsonConvert.SerializeObject(dataItem);
            if (string.IsNullOrWhiteSpace(pagesDataString)) { return; }

            var dks = new List<clsDataKonfig>() { pagesDK };
            await PushDataKonfigs(dks, pagesDataString, pushImmediately: false);

            // Refreshed after each store so pages just removed or added move between the two
            // lists.
            UpdateUnlistedPages();
        }

        /// <summary>
        /// Returns false for a blank name, an empty list, a missing stored page list, one that
        /// parses to null, or no match.
        /// </summary>
        public async Task<bool> TryRemoveMacroEditorPageByName(string macroEditorPageName)
        {
            if (string.IsNullOrWhiteSpace(macroEditorPageName)) { return false; }

            int pagesCount = AvailablePages.Count;
            if (pagesCount <= 0) { return false; }

            _Cache.NewDKCacheDictionary.TryGetValue(MacroPageConfigName, out var pageConfigurationDK);
            if (pageConfigurationDK is null) { return false; }

            var deserializePageConfiguration = JsonConvert.DeserializeObject<PageConfiguration>(pageConfigurationDK.LastValue);
            if (deserializePageConfiguration is null) { return false; }

            // Matching is exact and case sensitive; SingleOrDefault throws if two listed pages
            // share the header.
            var pageToRemove = AvailablePages.SingleOrDefault(x => x.PageHeader == macroEditorPageName);
            if (pageToRemove is null) { return false; }

            bool removeStatus = AvailablePages.Remove(pageToRemove);
            // Only the list entry is removed; the page's own configuration is left in place here.
            if (removeStatus == false) { return false; }

            await StorePagesConfiguration();

            return true;
        }

        /// <summary>
        /// Stores the list even when the page was not in it.
        /// </summary>
        public async Task RemovePage(EditorPage page)
        {
            var pages = AvailablePages;
            pages.Remove(page);
            await StorePagesConfiguration();
        }

        /// <summary>
        /// ToLookup tolerates several pages pointing at the same configuration name, where a
        /// dictionary would throw on the duplicate key.
        /// </summary>
        private void UpdateUnlistedPages()
        {
            var listedDatakonfigNames = AvailablePages.ToLookup(x => x.ConfigDatakonfigSName, x => x);

            var pageConfigDatakonfigs = this._DataKonfigNameService.GetPageConfigDKs();

            UnlistedPages.Clear();
            foreach (var dk in pageConfigDatakonfigs)
            {
                string dkName = dk.sName;

                // skip editorPages which are listed
                if (listedDatakonfigNames.Contains(dkName)) { continue; }

                // GetRandomFileName returns a random name such as "abcdefgh.xyz"; dropping the
                // extension gives "Hidden page (abcdefgh)". The name is new on every rebuild, so
                // hidden page headers differ between calls.
                string pageGuid = Path.GetRandomFileName();
                string pageGuidWithoutDot = Path.GetFileNameWithoutExtension(pageGuid);
                string pageName = $"Hidden page ({pageGuidWithoutDot})";
                
                var unlistedPage = new EditorPage()
                {
                    ConfigDatakonfigSName = dkName,
                    ConfigDK = dk,
                    PageHeader = pageName
                };
                UnlistedPages.Add(unlistedPage);
            }
        }
    }
}
