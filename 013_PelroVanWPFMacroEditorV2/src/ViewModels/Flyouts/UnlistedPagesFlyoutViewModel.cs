/*
 * Lists the cache service's unlisted pages in a view sorted by PageHeader. Menu actions on the
 * selected page become messenger messages for other parts of the editor to handle. The view is
 * built in the constructor. It is rebuilt when an UnlistedPagesUpdatedMessage says the collection
 * was updated, and only refreshed otherwise.
 */
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Services;
using SiMon_Common.Messages;
using CommunityToolkit.Mvvm.ComponentModel;
using System.Collections.ObjectModel;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
    public partial class UnlistedPagesFlyoutViewModel : ItemMenuFlyoutViewModel, IRecipient<UnlistedPagesUpdatedMessage>
    {
        private readonly IMacroEditorCacheService _MacroEditorCacheService;

        [ObservableProperty]
        private ICollectionView _UnlistedPagesView;

        [ObservableProperty]
        private EditorPage _SelectedEditorPage;

        public UnlistedPagesFlyoutViewModel(IMacroEditorCacheService macroEditorCacheService, IMessenger messenger) : base(messenger)
        {
            _MacroEditorCacheService = macroEditorCacheService;

            UpdateCollection();
        }

        private void UpdateCollection()
        {
            ObservableCollection<EditorPage> oss = _MacroEditorCacheService.UnlistedPages;

            // GetDefaultView returns the default view that WPF keeps for this collection instance,
            // so any other binding to the same collection sees the same view and its sorting.
            UnlistedPagesView = System.Windows.Data.CollectionViewSource.GetDefaultView(oss);
            // The sort names the property as a string and matches it at run time, so renaming
            // PageHeader on EditorPage would silently stop the sorting.
            UnlistedPagesView.SortDescriptions.Add(new System.ComponentModel.SortDescription("PageHeader", System.ComponentModel.ListSortDirection.Ascending));
        }

        [RelayCommand]
        private void ExecutePageAction(UnlistedPageAction action)
        {
            var selectedItem = SelectedEditorPage;

            // With no selection the command does nothing, and nothing is traced.
            if (selectedItem is null) return;

            // The trace is written before the switch, so an action value outside the four handled
            // cases is logged but sends no message.
            Trace.TraceInformation($"Page menu option '{action}' for unlisted page '{selectedItem.PageHeader}' was selected");

            switch (action)
            {
                case UnlistedPageAction.PreviewPage:

                    Messenger.Send(new PreviewHiddenPageMessage(selectedItem));

                    break;
                
                case UnlistedPageAction.ShowIssuesForPage:

                    // Issue analysis needs the page's loaded cache. Without it, a toast
                    // notification is sent instead of ShowIssuesForPageMessage.
                    if (selectedItem.LoadedCache == null)
                    {
                        Messenger.Send(new ToastNotificationMessage($"Analysis not possible because Page-DK content coudld not be loaded"));
                    }
                    else Messenger.Send(new ShowIssuesForPageMessage(selectedItem));

                    break;

                case UnlistedPageAction.RestorePage:

                    Messenger.Send(new RestoreHiddenPageMessage(selectedItem));

                    break;

                case UnlistedPageAction.ExportPage:

                    Messenger.Send(new ExportPageMessage(selectedItem));

                    break;
            }
        }

        /// <summary>
        /// Identifies this flyout to the item-menu base as the unlisted-pages menu.
        /// </summary>
        public override EditorItemFlyoutMenuType FlyoutMenuType => EditorItemFlyoutMenuType.UnlistedPages;

        public void Receive(UnlistedPagesUpdatedMessage message)
        {
            if (message.CollectionWasUpdated)
            {
                UpdateCollection();
            }

            // Refresh re-applies the sort and filter, so changes inside the existing collection
            // show in the list even when the view was not rebuilt.
            UnlistedPagesView?.Refresh();
        }

    }
}
