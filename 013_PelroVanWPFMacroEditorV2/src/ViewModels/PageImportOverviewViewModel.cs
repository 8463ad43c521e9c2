/*
 * Checks a page export's required data konfigs and macro templates against what already exists and
 * reports the result for an import dialog. The constructor builds sorted views over two private
 * requirement lists, then runs the collection step, which rebuilds those lists and derives the
 * status flags that the view binds to. The select and unselect commands mark which missing data
 * konfigs should be created. Accepting the import gathers the marked names and sends a
 * close-window message carrying a PageImportResult.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public partial class PageImportOverviewViewModel : ObservableObject
    {
        private readonly EditorPageExport _EditorPageExport;
        private readonly IMessenger _Messenger;
        private readonly clsCacheBase _Cache;

        [ObservableProperty]
        private bool _HasRequiredDataKonfigs;

        [ObservableProperty]
        private bool _HasRequiredMacros;

        [ObservableProperty]
        private ICollectionView _RequiredDataKonfigsView;

        [ObservableProperty]
        private ICollectionView _RequiredMacrosView;

        [ObservableProperty]
        private bool _AllRequiredItemsExist;

        [ObservableProperty]
        private bool _HasNoDKsOrAllItemsExist;

        [ObservableProperty]
        private bool _HasNoMacrosOrAllItemsExist;

        [ObservableProperty]
        private bool _DKsAreMissing;

        [ObservableProperty]
        private bool _DKsAreMissingAndCannotAllBeCreated;

        [ObservableProperty]
        private bool _DKsAreMissingButCanAllBeCreated;

        [ObservableProperty]
        private bool _IsToastVisible;

        /// <summary>
        /// Plain lists, not observable collections, so the views over them only show changes after
        /// Refresh is called.
        /// </summary>
        private readonly List<PageImportRequirement> _RequiredDataKonfigs = new List<PageImportRequirement>();
        private readonly List<PageImportRequirement> _RequiredMacros = new List<PageImportRequirement>();
        /// <summary>
        /// When null, macro templates are looked up in the cache's CachedMacroVorlagen instead of
        /// this list.
        /// </summary>
        private readonly List<string> _allExistingMacroTemplateNames = null;

        [ObservableProperty]
        private string _ToastMessage = "";
        public PageImportOverviewViewModel(clsCacheBase cache, EditorPageExport editorPageExport, IMessenger messenger, List<string> allMacroTemplatesSnames = null)
        {
            this._Cache = cache;
            this._EditorPageExport = editorPageExport;
            this._Messenger = messenger;
            this._allExistingMacroTemplateNames = allMacroTemplatesSnames;

            // The views must exist before CollectRequirementInformation runs, because the handlers
            // call Refresh on them to show the rebuilt lists.
            RequiredDataKonfigsView = CollectionViewSource.GetDefaultView(_RequiredDataKonfigs);
            RequiredDataKonfigsView.SortDescriptions.Add(new SortDescription("Name", ListSortDirection.Ascending));

            RequiredMacrosView = CollectionViewSource.GetDefaultView(_RequiredMacros);
            RequiredMacrosView.SortDescriptions.Add(new SortDescription("Name", ListSortDirection.Ascending));

            CollectRequirementInformation();
        }

        /// <summary>
        /// Each read of these properties builds a new command object, and each one can always
        /// execute.
        /// </summary>
        public IAsyncRelayCommand AcceptImportCommand => new AsyncRelayCommand(AcceptImport, () => true);
        public IRelayCommand CollectRequirementInformationCommand => new RelayCommand(CollectRequirementInformation, () => true);
        public IAsyncRelayCommand SelectAllMissingDKsCommand => new AsyncRelayCommand(SelectAllMissingDKs, () => true);
        public IAsyncRelayCommand UnselectAllMissingDKsCommand => new AsyncRelayCommand(UnselectAllMissingDKs, () => true);

        public EditorPageInformation EditorPageInformation => this._EditorPageExport.PageInformation;

        private async Task AcceptImport()
        {
            List<string> dksToCreate = new List<string>();
            List<string> macrosToCreate = new List<string>();

            // Creation is only considered when something is missing and the data konfig side is
            // what is missing; when only macros are missing, dksToCreate stays empty.
            if (AllRequiredItemsExist == false)
            {
                if (HasNoDKsOrAllItemsExist == false)
                {
                    dksToCreate.AddRange(CollectMissingItemsToCreate(_RequiredDataKonfigs));
                }
            }

            // The result always reports acceptance (true); the receiver of CloseLocalWindowMessage
            // gets the list of data konfig names to create.
            var resultItem = new PageImportResult(true, dksToCreate);

            var message = new CloseLocalWindowMessage(resultItem);
            _Messenger.Send(message);
            await Task.CompletedTask;
        }

        /// <summary>
        /// An item is kept only if it passes all four checks: it is not in the cache, it is a
        /// system data konfig, it is contained in the export, and it was marked for creation.
        /// </summary>
        private static List<string> CollectMissingItemsToCreate(List<PageImportRequirement> importRequirements)
        {
            var toCreate = new List<string>();
            foreach (var item in importRequirements)
            {
                if (item.InCache)
                {
                    continue;
                }

                if (item.IsSystemDK == false)
                {
                    continue;
                }

                if (item.InExport == false)
                {
                    continue;
                }

                if (item.CreateDuringImport == false)
                {
                    continue;
                }

                toCreate.Add(item.Name);
            }
            return toCreate;
        }

        private void CollectRequirementInformation()
        {
            var pageExport = this._EditorPageExport;

            // Each handler returns true when there are no requirements or when every required item
            // is already present.
            HasNoDKsOrAllItemsExist = HandleRequiredDataKonfigs(pageExport);
            HasNoMacrosOrAllItemsExist = HandleRequiredMacros(pageExport);
            AllRequiredItemsExist = HasNoDKsOrAllItemsExist && HasNoMacrosOrAllItemsExist;

            //CheckIfAllMissingDataKonfigsCanBeCreated
            var allCanBeCreated = CheckIfAllMissingDataKonfigsCanBeCreated();
            DKsAreMissing = !HasNoDKsOrAllItemsExist;
            DKsAreMissingAndCannotAllBeCreated = DKsAreMissing && !allCanBeCreated;
            DKsAreMissingButCanAllBeCreated = DKsAreMissing && allCanBeCreated;
        }

        private bool HandleRequiredDataKonfigs(EditorPageExport pageExport)
        {
            var pageInformation = pageExport.PageInformation;
            var cache = this._Cache;
            var requiredRef = pageInformation.RequiredDatakonfigs;
            var requiredDataKonfigsRef = this._RequiredDataKonfigs;

            var dataKonfigsListRef = pageExport.DataKonfigs;
            var distinct = Distinct(dataKonfigsListRef);
            // Duplicates are removed first because ToDictionary throws on a repeated key. Export
            // lookups through this dictionary use the default comparer, so names must match
            // exactly, including case.
            var dataKonfigsView = distinct.ToDictionary(x => x.sName, x => x);

            var allDataKonfigsExistInCache = true;

            // With no requirements, the method returns early and leaves the existing list
            // untouched; DKsAreMissing then comes out false regardless of the list's contents.
            if (requiredRef.Count == 0)
            {
                HasRequiredDataKonfigs = false;
                return true;
            }
            else
            {
                requiredDataKonfigsRef.Clear();

                foreach (var reqItem in requiredRef)
                {
                    // Cache presence and export presence are recorded independently, so an item
                    // can be both, either or neither.
                    var inCache = cache.NewDKCacheDictionary.ContainsKey(reqItem);
                    var inExport = dataKonfigsView.ContainsKey(reqItem);
                    var item = PageImportRequirement.DataKonfigRequirement(reqItem, inCache, inExport);
                    requiredDataKonfigsRef.Add(item);
                    if (inCache == false)
                    {
                        allDataKonfigsExistInCache = false;
                    }
                }

                HasRequiredDataKonfigs = true;
                RequiredDataKonfigsView?.Refresh();
                return allDataKonfigsExistInCache;
            }
        }

        /// <summary>
        /// DistinctBy keeps the first data konfig for each sName and drops later ones with the same
        /// name.
        /// </summary>
        private static List<clsDataKonfig> Distinct(List<clsDataKonfig> dks)
        {
            var result = dks.Select(x => new { Name = x.sName, Item = x })
                .DistinctBy(x => x.Name)
                .Select(x => x.Item)
                .ToList();
            return result;
        }

        /// <summary>
        /// Returns true unless some data konfig that is missing from the cache is also absent from
        /// the export. An empty list gives true.
        /// </summary>
        private bool CheckIfAllMissingDataKonfigsCanBeCreated()
        {
            var result = true;
            foreach (var item in _RequiredDataKonfigs)
            {
                if (item.InCache)
                {
                    continue;
                }
                if (item.InExport == false)
                {
                    result = false;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Returns true as soon as one data konfig that is missing from the cache is found in the
        /// export. An empty list gives false.
        /// </summary>
        private bool CheckIfSomeMissingDataKonfigsCanBeCreated()
        {
            var result = false;
            foreach (var item in _RequiredDataKonfigs)
            {
                if (item.InCache)
                {
                    continue;
                }
                if (item.InExport)
                {
                    result = true;
                    break;
                }

            }
            return result;
        }

        /// <summary>
        /// Keeps the first template data for each TemplateName, so that the ToDictionary in
        /// HandleRequiredMacros cannot hit a duplicate key.
        /// </summary>
        private static List<EditorPageExportTemplateData> Distinct(List<EditorPageExportTemplateData> dks)
        {
            var result = dks.Select(x => new { Name = x.TemplateName, Item = x })
                .DistinctBy(x => x.Name)
                .Select(x => x.Item)
                .ToList();
            return result;
        }

        private bool HandleRequiredMacros(EditorPageExport pageExport)
        {
            var pageInformation = pageExport.PageInformation;
            var cache = this._Cache;
            var requiredRef = pageInformation.RequiredMacroTemplates;
            var requiredMacroTemplatesRef = this._RequiredMacros;

            var macroTemplatesListRef = pageExport.MacroTemplates;
            var distinct = Distinct(macroTemplatesListRef);
            var macroTemplatesView = distinct.ToDictionary(x => x.TemplateName, x => x);

            var allMacroTemplatesExistInCache = true;

            if (requiredRef.Count == 0)
            {
                HasRequiredMacros = false;
                return true;
            }
            else
            {
                requiredMacroTemplatesRef.Clear();

                foreach (var reqItem in requiredRef)
                {
                    var inCache = false;
                    // Presence is tested ignoring case against either the supplied name list or
                    // the cached macro templates. The export lookup below is case-sensitive.
                    if (_allExistingMacroTemplateNames != null)
                    {
                        inCache = _allExistingMacroTemplateNames.Any(x => string.Equals(x, reqItem, System.StringComparison.OrdinalIgnoreCase));
                    }
                    else
                    {
                        inCache = cache.CachedMacroVorlagen.Any(x => string.Equals(x.sName, reqItem, System.StringComparison.OrdinalIgnoreCase));
                    }
                    // Stays empty when the export has no template of that exact name.
                    var packages = new List<EditorPageExportPackageData>();
                    if (macroTemplatesView.TryGetValue(reqItem, out var item))
                    {
                        packages.AddRange(item.Packages);
                    }
                    var requirement = PageImportRequirement.MacroTemplateRequirement(reqItem, inCache, packages);
                    requiredMacroTemplatesRef.Add(requirement);
                    if (inCache == false)
                    {
                        allMacroTemplatesExistInCache = false;
                    }
                }

                HasRequiredMacros = true;
                RequiredMacrosView?.Refresh();
                return allMacroTemplatesExistInCache;
            }
        }

        /// <summary>
        /// Returns true unless some macro that is missing from the cache is not in the export; this
        /// uses the requirement's own InExport value.
        /// </summary>
        private bool CheckIfMissingMacrosCanBeCreated()
        {
            var result = true;
            foreach (var item in _RequiredMacros)
            {
                if (item.InCache)
                {
                    continue;
                }
                if (item.InExport == false)
                {
                    result = false;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Only items missing from the cache but present in the export are marked. Any others are
        /// skipped so that their CreateDuringImport value stays as it was.
        /// CollectMissingItemsToCreate additionally requires IsSystemDK.
        /// </summary>
        private async Task SelectAllMissingDKs()
        {
            foreach (var item in _RequiredDataKonfigs)
            {
                if (item.InCache)
                {
                    continue;
                }
                if (item.InExport == false)
                {
                    continue;
                }
                item.CreateDuringImport = true;
            }
            await Task.CompletedTask;
        }

        /// <summary>
        /// Mirrors SelectAllMissingDKs with the same filter, clearing the mark instead of setting
        /// it.
        /// </summary>
        private async Task UnselectAllMissingDKs()
        {
            foreach (var item in _RequiredDataKonfigs)
            {
                if (item.InCache)
                {
                    continue;
                }
                if (item.InExport == false)
                {
                    continue;
                }
                item.CreateDuringImport = false;
            }
            await Task.CompletedTask;
        }

        private void ShowToast(string message)
        {
            // The generated setter only raises a change notification when the value differs.
            // Resetting to false first ensures that setting true raises one even if the toast is
            // already showing.
            IsToastVisible = false;
            ToastMessage = message;
            IsToastVisible = true;
        }
    }
}
