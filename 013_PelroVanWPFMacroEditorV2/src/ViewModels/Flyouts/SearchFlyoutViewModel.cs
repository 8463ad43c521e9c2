/*
 * View model for the search flyout. Opening it activates search on the status service and runs a
 * search, and closing it deactivates search and clears the results. Typing under three characters
 * deactivates search, while longer strings become the service's page filter. Results come from the
 * page search service into a private list shown through a collection view. They are reloaded on
 * each EditorPageSearchUpdateMessage while search is active, and choosing a result sends a message
 * to open that page's workspace.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.IconPacks;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Models.Search;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Data;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
    public partial class SearchFlyoutViewModel : MenuFlyoutViewModel, IRecipient<EditorPageSearchUpdateMessage>
    {
        private readonly IEditorSearchStatusService _EditorPageSearchService;
        private readonly IPageSearchService _PageSearchService;

        public SearchFlyoutViewModel(IEditorSearchStatusService editorPageSearchService, IPageSearchService pageSearchService, IMessenger messenger) : base(messenger)
        {
            _EditorPageSearchService = editorPageSearchService;
            _PageSearchService = pageSearchService;

            // The view wraps a plain List, which raises no change notifications, so every change
            // to _PageSearchResults must be followed by PageResults.Refresh().
            PageResults = CollectionViewSource.GetDefaultView(_PageSearchResults);
        }

        public override async Task<bool> InitialiseFlyoutData(object? data = null)
        {
            await base.InitialiseFlyoutData(data);
            await ActivateSearch();

            return true;
        }

        /// <summary>
        /// Closing never fails: search is deactivated first, then true is returned.
        /// </summary>
        public override async Task<bool> CanClose()
        {
            await DeactivateSearch();

            return true;
        }

        #region Data Properties

        public override string FlyoutHeader => "Search";
        public override PackIconForkAwesomeKind FlyoutHeaderIcon => PackIconForkAwesomeKind.SearchObjects;

        public IEditorSearchStatusService SearchService => _EditorPageSearchService;
        public ICollectionView? PageResults { get; }

        [ObservableProperty]
        private string? _SearchString = null;
        /// <summary>
        /// Results are cleared on every change. For example, "ab" also deactivates search, while
        /// "abc" only sets the filter string; this method does not run UpdateSearch itself.
        /// </summary>
        async partial void OnSearchStringChanged(string? value)
        {
            CleanSearchResults();
            if (value == null || value.Length < 3)
            {
                await DeactivateSearch();
                return;
            }

            SearchService.PageSearchFilterString = value;
        }

        [ObservableProperty]
        private bool? _AdvancedSearchIsVisible = null;

        private readonly List<EditorConfigurationSearchResult> _PageSearchResults = new();
        #endregion

        #region Commands

        [RelayCommand]
        private async Task ActivateSearch()
        {
            SearchService.ActivateSearch();
            await UpdateSearch();
        }

        [RelayCommand]
        private async Task DeactivateSearch()
        {
            SearchService.DeactivateSearch();
            CleanSearchResults();

            await Task.CompletedTask;
        }

        /// <summary>
        /// The handler is async void because message handlers must return void, so the messenger
        /// cannot observe exceptions thrown by UpdateSearch.
        /// </summary>
        public async void Receive(EditorPageSearchUpdateMessage message)
        {
            await UpdateSearch();
        }

        private async Task UpdateSearch()
        {
            // While search is inactive, the existing results are left unchanged.
            if (!SearchService.IsPageSearchActive) return;

            PageSearchOptions searchOptions = SearchService.GetOptions();

            List<EditorConfigurationSearchResult> searchResults = await _PageSearchService.SearchAll(searchOptions);
            // The list is cleared only after the await, so old results stay visible until new ones
            // arrive; the new results replace the old rather than being added to them.
            _PageSearchResults.Clear();
            _PageSearchResults.AddRange(searchResults);
            
            PageResults?.Refresh();
        }

        [RelayCommand]
        private async Task ResetSearchSettings()
        {
            SearchService.ResetSettingFlags();
            await Task.CompletedTask;
        }

        [RelayCommand]
        private async Task PageItemSelected(EditorItemCacheSearchResult? item)
        {
            EditorPageWrapper? pageWrapper = item?.Parent;
            // A null item, or an item without a parent page, sends nothing.
            if (pageWrapper == null) return;

            // The selected item is passed as the navigation target, so the opened workspace can go
            // to it.
            Messenger.Send(new OpenWorkspaceForEditorPageMessage(pageWrapper, NavigationTarget: item?.Item));

            await Task.CompletedTask;
        }

        [RelayCommand]
        private void SelectAllItemTypes()
        {
            SearchService.SetItemTypes(true);
        }

        [RelayCommand]
        private void UnselectAllItemTypes()
        {
            SearchService.SetItemTypes(false);
        }

        #endregion

        #region Private Members

        private void CleanSearchResults()
        {
            _PageSearchResults.Clear();
            PageResults?.Refresh();
        }

        #endregion
    }
}
