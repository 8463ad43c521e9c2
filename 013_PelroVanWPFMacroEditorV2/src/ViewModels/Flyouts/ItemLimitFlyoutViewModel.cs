/*
 * Backs a flyout that lists the pages where a macro template's limit applies, each paired with a
 * count. InitialiseFlyoutData accepts only a MacroLimitData; it copies that object's page/count
 * pairs into a private dictionary and exposes the limit, template name and template as bindable
 * properties. Any other input returns false and leaves the current state untouched. Picking a list
 * entry stores it in SelectedPageAndCount, which the open command reads. Closing is never blocked.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MahApps.Metro.IconPacks;
using SiMon_Classes;
using PelroVan.WPF.Business;
using PelroVan.WPF.MacroEditorV2.Models;
using System.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
    public partial class ItemLimitFlyoutViewModel : MenuFlyoutViewModel
    {
        #region Bindings
        [ObservableProperty] private int _CurrentMaxLimit;

        [ObservableProperty] private string _CurrentSName = "";

        [ObservableProperty] private clsMacroVorlage _CurrentMacroLimitTemplate;
        [ObservableProperty] private ICollectionView _CurrentMacroLimitOccurencesView;
        [ObservableProperty] private KeyValuePair<EditorPageWrapper, int>? _SelectedPageAndCount;
        #endregion Bindings

        #region Fields

        /// <summary>
        /// Keyed by page, so each page appears at most once with a single count.
        /// </summary>
        private readonly Dictionary<EditorPageWrapper, int> _PagesAndCounts = [];

        #endregion Fields
        public ItemLimitFlyoutViewModel(CommunityToolkit.Mvvm.Messaging.IMessenger messenger) : base(messenger)
        {
        }

        #region Properties
        public override string FlyoutHeader => "Macro limit occurences";
        public override PackIconForkAwesomeKind FlyoutHeaderIcon => (PackIconForkAwesomeKind)521;
        #endregion Properties

        public async override Task<bool> CanClose()
        {
            await Task.CompletedTask;
            return true;
        }

        public async override Task<bool> InitialiseFlyoutData(object? data = null)
        {
            if (data is not MacroLimitData macroLimitData)
            {
                return false;
            }

            // The dictionary is cleared before refilling, so data from an earlier call cannot
            // collide: Dictionary.Add throws on a duplicate key.
            _PagesAndCounts.Clear();

            foreach (var (page, count) in macroLimitData.PagesAndCounts)
            {
                _PagesAndCounts.Add(page, count);
            }

            CurrentMaxLimit = macroLimitData.Limit;
            CurrentSName = macroLimitData.Template.sName;
            CurrentMacroLimitTemplate = macroLimitData.Template;
            // The view is refreshed only if one has been assigned, so the bound list re-reads the
            // new entries.
            CurrentMacroLimitOccurencesView?.Refresh();

            await Task.CompletedTask;
            return true;
        }


        #region Commands
        /// <summary>
        /// Only records the choice; nothing is opened until OpenSelectedPage runs.
        /// </summary>
        [RelayCommand]
        private void SelectPage(KeyValuePair<EditorPageWrapper, int> pageAndCount)
        {
            SelectedPageAndCount = pageAndCount;
        }

        [RelayCommand]
        private void OpenSelectedPage()
        {
            // With no selection, the command returns and does nothing.
            if (SelectedPageAndCount is not KeyValuePair<EditorPageWrapper, int> selectedPageAndCount) { return; }

            TraceHelper.TraceTodo("Open page");
        }
        #endregion Commands

        #region EventHandlers
        private void MacroLimitListBox_MouseDoubleClick(KeyValuePair<EditorPageWrapper, int> listBoxItem)
        {
            var page = listBoxItem.Key;
            var workspaceType = page.WorkspaceType;
            var pageToOpen = page.Page;
            TraceHelper.TraceTodo("Open page");
        }
        #endregion EventHandlers
    }
}
