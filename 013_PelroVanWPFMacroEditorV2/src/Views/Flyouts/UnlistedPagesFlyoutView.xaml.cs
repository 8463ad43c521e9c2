/*
 * Code-behind for the unlisted pages flyout, routing clicked UnlistedPageAction values and
 * double-clicks to the view model's ExecutePageActionCommand. Both paths meet in
 * ExecutePageActionCommand, which runs the command only when CanExecute allows it.
 */
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.MacroEditorV2.Views.Flyouts
{
    /// <summary>
    /// Interaction logic for UnlistedPagesFlyoutView.xaml
    /// </summary>
    public partial class UnlistedPagesFlyoutView : UserControl
    {
        public UnlistedPagesFlyoutView()
        {
            InitializeComponent();
        }
        
        /// <summary>
        /// A hard cast: it returns null for a null DataContext but throws InvalidCastException if
        /// the DataContext holds any other type.
        /// </summary>
        public UnlistedPagesFlyoutViewModel ViewModel =>
            (UnlistedPagesFlyoutViewModel)this.DataContext;

        /// <summary>
        /// The type checks only gate the call; the command itself is then read through the
        /// ViewModel property.
        /// </summary>
        private void PageActionClickHandler(object sender, RoutedEventArgs e)
        {
            if (DataContext is not UnlistedPagesFlyoutViewModel viewModel) 
                return;
            
            if (sender is not FrameworkElement fe) 
                return;
            
            if (fe.Tag is not UnlistedPageAction action) 
                return;
            
            this.ExecutePageActionCommand(action);
        }
        
        /// <summary>
        /// A double-click wherever this handler is attached always requests PreviewPage, whatever
        /// element was clicked.
        /// </summary>
        private void MouseDoubleClickHandler(object sender, MouseButtonEventArgs e)
        {
            this.ExecutePageActionCommand(UnlistedPageAction.PreviewPage);
        }

        private void ExecutePageActionCommand(UnlistedPageAction action)
        {
            var vm = ViewModel;
            if (vm is null)
                return;

            var command = vm.ExecutePageActionCommand;
            if (command.CanExecute(action))
                command.Execute(action);
        }
    }
}
