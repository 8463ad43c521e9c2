/*
 * Runs one text query against both cached items and editor pages, then merges the grouped hits
 * into a single flat list in which header rows precede their items. The Search command validates
 * the text and builds a cache parameter and page options from the bound properties and filter
 * helper lists. It calls the two services one after the other and writes the combined rows into
 * the backing lists. Each backing list is wrapped once in a default collection view, so lists are
 * always changed in place and followed by Refresh. Selecting a result sends messenger messages
 * that switch to the macro editor and open the matching page.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Models.Search;
using SiMon_Common.Enums;
using SiMon_Common.Models;
using SiMon_Common.Services;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;
using SiMon_Languages;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;

namespace RenreNo.WPF.ViewModels
{
	public partial class SearchViewModel : DevOpsViewModelCacheBase
	{
		private readonly InstanceSettings _InstanceSettings;
		private readonly CacheSearchService _SearchService;
		private readonly IPageSearchService _PageSearchService;
		private bool _TypeFiltersInitialised = false;
		private bool _PageFiltersInitialised = false;
		/// <summary>
		/// Re-entry guard for the Search command, so a second trigger while a search is awaiting
		/// returns at once.
		/// </summary>
		private bool _IsCurrentlySearching = false;
		/// <summary>
		/// Every SearchableType value, used as the fallback type list when no type filter is
		/// selected.
		/// </summary>
		private readonly List<SearchableType> _AllSearchableTypes = new List<SearchableType>();
		private readonly List<SearchablePageType> _AllSearchablePageTypes = new List<SearchablePageType>();
		/// <summary>
		/// Backing lists for the collection views created in the constructor; the views keep these
		/// exact instances, so they must never be reassigned.
		/// </summary>
		private readonly List<CacheSearchTypeFilterHelper> _FilterItems = new List<CacheSearchTypeFilterHelper>();
		private readonly List<PageSearchTypeFilterHelper> _PageFilterItems = new List<PageSearchTypeFilterHelper>();
		/// <summary>
		/// Header rows copied out of _Results after each search, feeding the TypeHeaders view.
		/// </summary>
		private readonly List<SearchResultHeaderItem> _HeaderItems = new List<SearchResultHeaderItem>();
		private readonly List<SearchResultItem> _Results = new List<SearchResultItem>();

		/// <summary>
		/// Rows are a mix of header rows, result rows and one trailing spacer, all under the
		/// SearchResultItem base type.
		/// </summary>
		[ObservableProperty]
		private ICollectionView _SearchResults;

		[ObservableProperty]
		private ICollectionView _TypeFilterItems;

		[ObservableProperty]
		private ICollectionView _PageTypeFilterItems;

		[ObservableProperty]
		private ICollectionView _TypeHeaders;

		[ObservableProperty]
		private string _SearchText = "";

		[ObservableProperty]
		private bool _IsRegex = false;

		[ObservableProperty]
		private bool _IsCaseSensitive = false;

		[ObservableProperty]
		private bool _SearchOnlyInIdentifier = false;

		[ObservableProperty]
		private bool _FilterByTypeActive = false;

		[ObservableProperty]
		private bool _IsTypeFilterOpen = false;

		[ObservableProperty]
		private bool _HasAnyResults = false;

		public SearchViewModel(DevOpsCache cache,
			InstanceSettings instanceSettings,
			CacheSearchService searchService,
			IPageSearchService pageSearchService,
			IMessageService messageService,
			ILogger logger) : base(cache, messageService, logger)
		{
			_InstanceSettings = instanceSettings;
			_SearchService = searchService;
			_PageSearchService = pageSearchService;
			// Enumerates each enum value once at construction; later filter choices never change
			// these lists.
			IEnumerable<SearchableType> availableTypes = System.Enum.GetValues(typeof(SearchableType)).Cast<SearchableType>();
			_AllSearchableTypes.AddRange(availableTypes);
			IEnumerable<SearchablePageType> availablePageTypes = System.Enum.GetValues(typeof(SearchablePageType)).Cast<SearchablePageType>();
			_AllSearchablePageTypes.AddRange(availablePageTypes);
			// List<T> raises no change notifications, so the views stay stale until Refresh is
			// called after each edit.
			this.SearchResults = CollectionViewSource.GetDefaultView(_Results);
			this.TypeFilterItems = CollectionViewSource.GetDefaultView(_FilterItems);
			this.PageTypeFilterItems = CollectionViewSource.GetDefaultView(_PageFilterItems);
			this.TypeHeaders = System.Windows.Data.CollectionViewSource.GetDefaultView(_HeaderItems);
		}

		/// <summary>
		/// Filter helpers are built on the first navigation only; later navigations keep the user's
		/// current selections because the initialised flags stay true.
		/// </summary>
		public override void OnNavigation(object payload)
		{
			base.OnNavigation(payload);
			InitialiseFilterTypes();
			InitialisePageFilterTypes();
		}

		/// <summary>
		/// Passing forceUpdate rebuilds the helpers and discards all selections; the set of types
		/// depends on the DevOpsType read at that moment.
		/// </summary>
		protected void InitialiseFilterTypes(bool forceUpdate = false)
		{
			if (!forceUpdate && _TypeFiltersInitialised)
				return;

			List<CacheSearchTypeFilterHelper> filterItems = GetFilterHelperItems();
			_FilterItems.Clear();
			_FilterItems.AddRange(filterItems);
			this.TypeFilterItems.Refresh();
			_TypeFiltersInitialised = true;
		}

		/// <summary>
		/// Same build-once pattern as InitialiseFilterTypes, but for the fixed three page types.
		/// </summary>
		protected void InitialisePageFilterTypes(bool forceUpdate = false)
		{
			if (!forceUpdate && _PageFiltersInitialised)
				return;

			List<PageSearchTypeFilterHelper> filterItems = GetPageFilterHelperItems();
			_PageFilterItems.Clear();
			_PageFilterItems.AddRange(filterItems);
			this.PageTypeFilterItems.Refresh();
			_PageFiltersInitialised = true;
		}

		[RelayCommand]
		private async Task Search()
		{
			try
			{
				if (_IsCurrentlySearching) return;
				_IsCurrentlySearching = true;
				// Shows the busy indicator before validation; the finally block clears it on every
				// exit path, including the early returns below.
				_MessageService.SendBusyMessage(true, SiMon_Languages.Resources.searching, false, _Cache.Identifier);

				// Empty or whitespace text stops here with a toast and no service call.
				bool parameterAreValid = await ValidateSearchParameter();
				if (!parameterAreValid) return;

				// Find cache items
				List<SearchResultItem> cacheResults = await SearchCache();

				// Find pages
				List<SearchResultItem> pageResults = await SearchPages();

				// Concat results
				IEnumerable<SearchResultItem> allResults = cacheResults.Concat(pageResults);

				// Check for results
				if (!allResults.Any())
				{
					// When both sources return nothing, the previous results are cleared so stale
					// rows are not left on screen.
					await _MessageService.SendToastMessage(SiMon_Languages.Resources.did_not_find_anything_with_search_parameter);
					ClearSearchResults();
					return;
				}

				// Update results
				UpdateSearchResults(allResults);
			}
			finally
			{
				_MessageService.SendBusyMessage(false, "", false, "");
				_IsCurrentlySearching = false;
			}
		}

		/// <summary>
		/// A null parameter is treated like an empty result, so the concatenation in Search always
		/// receives a list.
		/// </summary>
		private async Task<List<SearchResultItem>> SearchCache()
		{
			CacheSearchParameter? cacheParameter = await CollectCacheSearchParameter();
			if (cacheParameter == null) return new List<SearchResultItem>();
			return await ApplySearchParameter(cacheParameter);
		}

		private async Task<List<SearchResultItem>> SearchPages()
		{
			PageSearchOptions? pageParameter = await CollectPageSearchParameter();
			if (pageParameter == null) return new List<SearchResultItem>();
			return await ApplySearchParameter(pageParameter);
		}

		#region Search
		/// <summary>
		/// GroupBy keeps the order in which each ReadableType first appears. Example: hits
		/// A(Macro), B(Rule), C(Macro) become [Macro header (2), A, C, Rule header (1), B].
		/// </summary>
		private async Task<List<SearchResultItem>> ApplySearchParameter(CacheSearchParameter parameter)
		{
			// Search
			CacheSearchResults? result = await _SearchService.SearchAsync(parameter);
			if (result == null) return new List<SearchResultItem>();
			IEnumerable<IGrouping<string, CacheSearchResult>> resultGroups = result.SearchResults.GroupBy(x => x.ReadableType);
			List<SearchResultItem> resultCollection = new List<SearchResultItem>();
			foreach (var group in resultGroups)
			{
				string groupHeader = group.Key;
				List<CacheSearchResult> items = group.ToList();
				// The header carries the group size so the UI can show a count without scanning
				// the items.
				resultCollection.Add(new SearchResultHeaderItem(groupHeader, items.Count));
				resultCollection.AddRange(items);
			}
			return resultCollection;
		}

		/// <summary>
		/// Every page hit goes under one "Editor pages" header; a null or empty list produces no
		/// header at all.
		/// </summary>
		private async Task<List<SearchResultItem>> ApplySearchParameter(PageSearchOptions options)
		{
			List<EditorConfigurationSearchResult> results = await _PageSearchService.SearchAll(options);
			if (results == null || results.Count == 0) return new List<SearchResultItem>();
			List<SearchResultItem> resultCollection = new List<SearchResultItem>()
			{
				new SearchResultHeaderItem("Editor pages", results.Count)
			};
			resultCollection.AddRange(results);
			return resultCollection;
		}
		#endregion

		#region Parameter
		private async Task<bool> ValidateSearchParameter()
		{
			string? searchText = this.SearchText;
			if (string.IsNullOrWhiteSpace(searchText))
			{
				await _MessageService.SendToastMessage(SiMon_Languages.Resources.search_identifier_cannot_be_empty);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Regex is assigned after CaseSensitive, so with both boxes ticked the mode is Regex and
		/// case sensitivity is not passed to the cache search.
		/// </summary>
		private async Task<CacheSearchParameter?> CollectCacheSearchParameter()
		{
			// Prepare parameter
			TextSearchMode searchMode = TextSearchMode.Default;
			if (this.IsCaseSensitive) searchMode = TextSearchMode.CaseSensitive;
			if (this.IsRegex) searchMode = TextSearchMode.Regex;
			CacheSearchParameter parameter = new CacheSearchParameter(this.SearchText, searchMode);

			// Check settings and update parameter
			if (this.SearchOnlyInIdentifier) parameter.LimitSearchToIdentifierOnly();
			// Types are limited only when the filter switch is on and at least one type is ticked;
			// otherwise the search covers all types.
			if (this.FilterByTypeActive && AreSearchableTypesSelected())
				parameter.LimitSearchToTypes(GetSearchableTypes());

			// Return Parameter
			return await Task.FromResult(parameter);
		}

		/// <summary>
		/// Unlike the cache parameter, case sensitivity and regex are passed as separate flags
		/// here. A page type whose helper is missing, for example before initialisation, counts as
		/// not selected.
		/// </summary>
		private async Task<PageSearchOptions?> CollectPageSearchParameter()
		{
			// Prepare parameter
			PageSearchOptions options = new PageSearchOptions()
			{
				SearchString = this.SearchText,
				CaseSensitive = this.IsCaseSensitive,
				SearchStringIsRegex = this.IsRegex,
				OnlyIdentifiers = this.SearchOnlyInIdentifier,
				SearchDatakonfigs = IsPageFilterSelected(SearchablePageType.Datakonfigs),
				SearchAnnotations = IsPageFilterSelected(SearchablePageType.Annotations),
				SearchMacros =
				IsPageFilterSelected(SearchablePageType.Macros),
				ShowRestrictedPages = _InstanceSettings.DevOpsType == DevOpsType.Full,
			};

			// Return Parameter
			return await Task.FromResult(options);
		}

		/// <summary>
		/// True if any cache type helper is ticked; an empty helper list gives false.
		/// </summary>
		private bool AreSearchableTypesSelected()
		{
			return _FilterItems.Any(x => x.IsSelected);
		}

		private bool IsPageFilterSelected(SearchablePageType pageType)
		{
			PageSearchTypeFilterHelper? filter = _PageFilterItems.FirstOrDefault(x => x.SearchableType == pageType);
			return filter?.IsSelected ?? false;
		}

		/// <summary>
		/// Returns the ticked types, or every enum value when none are ticked.
		/// </summary>
		private List<SearchableType> GetSearchableTypes()
		{
			IEnumerable<SearchableType> result = this._FilterItems.Where(x => x.IsSelected).Select(x => x.SearchableType);
			return result.Any() ? result.ToList() : _AllSearchableTypes;
		}
		#endregion

		#region Page Search
		[RelayCommand]
		private async Task PageItemSelected(EditorItemCacheSearchResult item)
		{
			await OpenPageWithItemNavigation(item);
		}
		#endregion

		#region Details
		/// <summary>
		/// Dispatches on the runtime type of the clicked row, and the first matching arm wins;
		/// header rows and any other type do nothing.
		/// </summary>
		[RelayCommand]
		private async Task OpenDetails(SearchResultItem item)
		{
			if (item == null) return;
			Trace.TraceInformation("Opening details for item type " + item.GetType().Name);
			Task detailTask = item switch
			{
				SearchResultHeaderItem header => Task.CompletedTask,
				CacheSearchResult cacheSearchResult => OpenCacheItemDetails(cacheSearchResult),
				EditorConfigurationSearchResult editorConfig => OpenPage(editorConfig),
				EditorItemCacheSearchResult editorConfigItem => OpenPageWithItemNavigation(editorConfigItem),
				_ => Task.CompletedTask
			};
			await detailTask;
		}

		/// <summary>
		/// A result without an attached item is ignored rather than sent to the detail view.
		/// </summary>
		private async Task OpenCacheItemDetails(CacheSearchResult resultItem)
		{
			if (resultItem == null || resultItem.Item == null) return;
			IDevOpsChangeable viewItem = resultItem.Item;
			await _MessageService.SendOpenDetailViewMessage(viewItem);
		}

		/// <summary>
		/// Navigates to the macro editor first, then asks it to open the page as a
		/// global-configuration or normal page workspace.
		/// </summary>
		private async Task OpenPage(EditorConfigurationSearchResult resultItem)
		{
			if (resultItem == null) return;
			await NavigateToMacroEditor();
			WorkspaceType workspaceType = resultItem.GlobalConfiguration ? WorkspaceType.GlobalConfiguration : WorkspaceType.Page;
			EditorPageWrapper pageWrapper = new EditorPageWrapper(workspaceType, resultItem.Page);
			OpenWorkspaceForEditorPageMessage openMessage = new OpenWorkspaceForEditorPageMessage(pageWrapper, null, null, null);
			_Messenger.Send(openMessage);

			// When the hit came from a page search, the search flyout is opened and then handed
			// the same options, in that order.
			PageSearchOptions? options = resultItem.Options;
			if (options != null)
			{
				OpenEditorSettingsFlyoutMessage openSettings = new OpenEditorSettingsFlyoutMessage(EditorSettingsFlyoutMenuType.Search, null);
				ActivatePageSearchMessage activateSearch = new ActivatePageSearchMessage(options);
				_Messenger.Send(openSettings);
				_Messenger.Send(activateSearch);
			}
			await Task.CompletedTask;
		}

		/// <summary>
		/// Needs the parent page wrapper; without one the result cannot be opened and nothing is
		/// sent. The matched item travels in the open message together with its page.
		/// </summary>
		private async Task OpenPageWithItemNavigation(EditorItemCacheSearchResult resultItem)
		{
			if (resultItem == null) return;
			EditorPageWrapper? pageWrapper = resultItem.Parent;
			if (pageWrapper == null) return;
			await NavigateToMacroEditor();
			OpenWorkspaceForEditorPageMessage openMessage = new OpenWorkspaceForEditorPageMessage(pageWrapper, null, null, resultItem.Item);
			_Messenger.Send(openMessage);

			PageSearchOptions? options = resultItem.Options;
			if (options != null)
			{
				OpenEditorSettingsFlyoutMessage openSettings = new OpenEditorSettingsFlyoutMessage(EditorSettingsFlyoutMenuType.Search, null);
				ActivatePageSearchMessage activateSearch = new ActivatePageSearchMessage(options);
				_Messenger.Send(openSettings);
				_Messenger.Send(activateSearch);
			}
		}

		/// <summary>
		/// The send result is awaited, so the editor switch finishes before callers send workspace
		/// messages that the editor must receive.
		/// </summary>
		private async Task NavigateToMacroEditor()
		{
			NavigateToMacroEditorMessage message = new NavigateToMacroEditorMessage();
			await _Messenger.Send(message);
		}
		#endregion

		#region Filter Type
		/// <summary>
		/// Unticks every cache type and ticks every page type. With no cache type ticked, the cache
		/// search is not limited by type even if the filter switch is on.
		/// </summary>
		[RelayCommand]
		private async Task ResetFilters()
		{
			await SetTypeFilter(false);
			await SetPageTypeFilter(true);
		}

		[RelayCommand]
		private async Task EnableTypeFilter()
		{
			await SetTypeFilter(true);
		}

		[RelayCommand]
		private async Task DisableTypeFilter()
		{
			await SetTypeFilter(false);
		}

		/// <summary>
		/// Changes the existing helper objects in place without rebuilding the lists or refreshing
		/// the views.
		/// </summary>
		private async Task SetTypeFilter(bool value = false)
		{
			foreach (CacheSearchTypeFilterHelper filterItem in _FilterItems)
			{
				filterItem.IsSelected = value;
			}
			await Task.CompletedTask;
		}

		[RelayCommand]
		private async Task EnablePageTypeFilter()
		{
			await SetPageTypeFilter(true);
		}

		[RelayCommand]
		private async Task DisablePageTypeFilter()
		{
			await SetPageTypeFilter(false);
		}

		private async Task SetPageTypeFilter(bool value = true)
		{
			foreach (PageSearchTypeFilterHelper filterItem in _PageFilterItems)
			{
				filterItem.IsSelected = value;
			}
			await Task.CompletedTask;
		}
		#endregion

		#region Helpers
		/// <summary>
		/// Empties both backing lists and refreshes both views; HasAnyResults becomes false.
		/// </summary>
		private void ClearSearchResults()
		{
			this._Results.Clear();
			this._HeaderItems.Clear();
			this.SearchResults.Refresh();
			this.TypeHeaders.Refresh();
			this.HasAnyResults = false;
		}

		/// <summary>
		/// The spacer is always appended after the real rows, so HasAnyResults is based on the
		/// header count rather than on _Results. Every non-empty group adds a header, so results
		/// always mean at least one header.
		/// </summary>
		private void UpdateSearchResults(IEnumerable<SearchResultItem> results)
		{
			// Clear current collection
			_Results.Clear();
			_Results.AddRange(results);
			_Results.Add(SearchResultSpacer.FinishSpacer);
			_HeaderItems.Clear();
			_HeaderItems.AddRange(_Results.OfType<SearchResultHeaderItem>());
			this.HasAnyResults = _HeaderItems.Count > 0;
			this.SearchResults.Refresh();
			this.TypeHeaders.Refresh();
		}

		/// <summary>
		/// All three page types start ticked, so page search covers every kind until the user
		/// unticks one.
		/// </summary>
		private static List<PageSearchTypeFilterHelper> GetPageFilterHelperItems()
		{
			return new List<PageSearchTypeFilterHelper>()
			{
				new PageSearchTypeFilterHelper(SearchablePageType.Macros, null, true),
				new PageSearchTypeFilterHelper(SearchablePageType.Datakonfigs, null, true),
				new PageSearchTypeFilterHelper(SearchablePageType.Annotations, null, true)
			};
		}

		/// <summary>
		/// Full instances get all ten cache types; any other DevOpsType gets only DataKonfigs and
		/// Pages.
		/// </summary>
		private List<CacheSearchTypeFilterHelper> GetFilterHelperItems()
		{
			InstanceSettings instanceSetting = _InstanceSettings;
			return instanceSetting.DevOpsType == DevOpsType.Full ?
				GetAllFilterHelperItems() :
				GetBasicFilterHelperItems();
		}

		private static List<CacheSearchTypeFilterHelper> GetAllFilterHelperItems()
		{
			return new List<CacheSearchTypeFilterHelper>()
			{
				new CacheSearchTypeFilterHelper(SearchableType.CommonMacroCode, "Common macro code", true),
				new CacheSearchTypeFilterHelper(SearchableType.DataKonfigs, null, true),
				new CacheSearchTypeFilterHelper(SearchableType.Formulas, null, true),
				new CacheSearchTypeFilterHelper(SearchableType.Images, null, true),
				new CacheSearchTypeFilterHelper(SearchableType.Macros, null, true),
				new CacheSearchTypeFilterHelper(SearchableType.MacroTemplates, "Macro templates", true),
				new CacheSearchTypeFilterHelper(SearchableType.Rules, null, true),
				new CacheSearchTypeFilterHelper(SearchableType.Users, null, true),
				new CacheSearchTypeFilterHelper(SearchableType.XamlSchemas, "Xaml schemas", true),
				new CacheSearchTypeFilterHelper(SearchableType.Pages, null, true),
			};
		}

		/// <summary>
		/// Reduced set, also all ticked at creation.
		/// </summary>
		private static List<CacheSearchTypeFilterHelper> GetBasicFilterHelperItems()
		{
			return new List<CacheSearchTypeFilterHelper>()
			{
				new CacheSearchTypeFilterHelper(SearchableType.DataKonfigs, null, true),
				new CacheSearchTypeFilterHelper(SearchableType.Pages, null, true),
			};
		}
		#endregion
	}
}
