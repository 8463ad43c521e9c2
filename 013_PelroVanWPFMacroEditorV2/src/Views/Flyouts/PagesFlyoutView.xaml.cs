/*
 * Code-behind for the pages flyout. It forwards button clicks to commands on a
 * PagesFlyoutViewModel taken from DataContext, and it stops the page list from keeping a
 * selection. Flyout-level actions arrive as a PageAction value in the clicked element's Tag and go
 * through ExecutePageActionCommand after a CanExecute check. Per-page buttons carry an EditorPage
 * in their Tag and pass it straight to the matching command. Each handler silently returns when
 * the DataContext, sender or Tag has the wrong type, so a mis-bound button does nothing instead of
 * throwing.
 */
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.MacroEditorV2.Views.Flyouts
{
    public partial class PagesFlyoutView : UserControl
    {

        public PagesFlyoutView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Runs the flyout-level action named by the sender's Tag, then clears the list selection
        /// whether or not the command could run. An early return on a wrong DataContext, sender or
        /// Tag skips that reset.
        /// </summary>
        private void PageActionClickHandler(object sender, RoutedEventArgs e)
        {
            if (DataContext is not PagesFlyoutViewModel viewModel) 
                return;
            
            if (sender is not FrameworkElement fe) 
                return;
            
            if (fe.Tag is not PageAction action) 
                return;

            var command = viewModel.ExecutePageActionCommand;
            if (command.CanExecute(action))
                command.Execute(action);
            
            ResetListViewSelection();
        }
        
        /// <summary>
        /// Any selection is undone at once, so the list acts as a display with buttons rather than
        /// a selection. Setting SelectedItem to null raises this event again, but the second reset
        /// finds nothing selected and raises no further change.
        /// </summary>
        private void PagesListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ResetListViewSelection();
        }
        
        private void ResetListViewSelection()
        {
            PagesListView.SelectedItem = null;
        }
        
        /// <summary>
        /// Marking the right-button press as handled stops it from bubbling on to ancestor handlers
        /// that do not listen for handled events.
        /// </summary>
        private void Grid_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            e.Handled = true;
        }
        
        /// <summary>
        /// Follows the same pattern as the other per-page handlers below. The page comes from the
        /// sender's Tag, and Execute is called directly, without the CanExecute check used for page
        /// actions.
        /// </summary>
        private void UpdatePageProperties_Click(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is not PagesFlyoutViewModel vm)
                return;

            if (sender is not FrameworkElement fe)
                return;

            if (fe.Tag is not EditorPage page)
                return;

            vm.UpdatePagePropertiesCommand.Execute(page);
        }
        
        private void AnalysePage_Click(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is not PagesFlyoutViewModel vm)
                return;

            if (sender is not FrameworkElement fe)
                return;

            if (fe.Tag is not EditorPage page)
                return;

            vm.AnalysePageCommand.Execute(page);
        }
        
        private void ExportPage_Click(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is not PagesFlyoutViewModel vm)
                return;

            if (sender is not FrameworkElement fe)
                return;

            if (fe.Tag is not EditorPage page)
                return;

            vm.ExportPageCommand.Execute(page);
        }

        private void ActivateAllMacros_Click(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is not PagesFlyoutViewModel vm)
                return;

            if (sender is not FrameworkElement fe)
                return;

            if (fe.Tag is not EditorPage page)
                return;

            vm.ActivateAllPageMacrosCommand.Execute(page);
        }

        private void DeactivateAllPageMacros_Click(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is not PagesFlyoutViewModel vm)
                return;

            if (sender is not FrameworkElement fe)
                return;

            if (fe.Tag is not EditorPage page)
                return;

            vm.DeactivateAllPageMacrosCommand.Execute(page);
        }
        
        private void ClearPage_Click(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is not PagesFlyoutViewModel vm)
                return;

            if (sender is not FrameworkElement fe)
                return;

            if (fe.Tag is not EditorPage page)
                return;

            vm.ClearPageCommand.Execute(page);
        }
        
        private void RemovePage_Click(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is not PagesFlyoutViewModel vm)
                return;

            if (sender is not FrameworkElement fe)
                return;

            if (fe.Tag is not EditorPage page)
                return;

            vm.RemovePageCommand.Execute(page);
        }

        private void ShowIssuesForPage_Click(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is not PagesFlyoutViewModel vm)
                return;

            if (sender is not FrameworkElement fe)
                return;

            if (fe.Tag is not EditorPage page)
                return;

            vm.ShowIssuesForPageCommand.Execute(page);
        }
    }
}
