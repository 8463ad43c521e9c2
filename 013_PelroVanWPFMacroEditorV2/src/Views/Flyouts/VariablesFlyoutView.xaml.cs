/*
 * Code-behind for the variables flyout that turns mouse-driven ListView selection into a sorted
 * list of clsDataKonfig items on VariablesFlyoutViewModel.SelectedDatakonfigs. A PreviewMouseDown
 * flag marks which selection changes come from the user. Ctrl-clicks are gathered in a private
 * buffer and are only pushed to the view model with the next plain click. The view also listens to
 * the view model, clearing the ListView when SelectedDatakonfigs becomes null, and it clears both
 * buffer and selection when the list loses focus outside a click.
 */
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;
using SiMon_Classes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.MacroEditorV2.Views.Flyouts
{
    public partial class VariablesFlyoutView : UserControl
    {
        /// <summary>
        /// Set by PreviewMouseDown and reset after each selection change it handles; selection
        /// changes arriving while it is false are ignored.
        /// </summary>
        private bool _ClickIsFromMouseDown = false;
        /// <summary>
        /// Holds the items picked with Ctrl held, which wait to be sent to the view model together
        /// with the next plain click.
        /// </summary>
        private List<clsDataKonfig> _DKsToAddFromMultiSelect = new List<clsDataKonfig>();
        
        public VariablesFlyoutView()
        {
            InitializeComponent();
            
            this.DataContextChanged += VariablesFlyoutView_DataContextChanged;
        }
        
        public VariablesFlyoutViewModel ViewModel =>
            (VariablesFlyoutViewModel)this.DataContext;
        
        /// <summary>
        /// Moves the PropertyChanged subscription from the old view model to the new one, so the
        /// view only reacts to its current view model.
        /// </summary>
        private void VariablesFlyoutView_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.OldValue is VariablesFlyoutViewModel oldVm)
            {
                oldVm.PropertyChanged -= ViewModel_PropertyChanged;
            }
            
            if (e.NewValue is VariablesFlyoutViewModel newVm)
            {
                newVm.PropertyChanged += ViewModel_PropertyChanged;
            }
        }
        
        private void ViewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (sender is not VariablesFlyoutViewModel vm)
                return;

            var propName = e.PropertyName;
            if (string.IsNullOrWhiteSpace(propName))
                return;

            if (!propName.Equals(nameof(VariablesFlyoutViewModel.SelectedDatakonfigs)))
                return;

            var selectedDksOnVm = vm.SelectedDatakonfigs;
            // UnselectAll raises SelectionChanged, and the selection handler ignores it unless a
            // mouse-down flag is still pending.
            if (selectedDksOnVm is null)
                DataKonfig_ListView.UnselectAll();
        }

        private void DataKonfig_ListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (_ClickIsFromMouseDown == false)
                return;

            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
            {
                foreach (var addedItem in e.AddedItems.Cast<object>())
                {
                    if (addedItem is not clsDataKonfig dk)
                        continue;
                    
                    _DKsToAddFromMultiSelect.Add(dk);
                }
                
                foreach (var removedItem in e.RemovedItems.Cast<object>())
                {
                    if (removedItem is not clsDataKonfig dk)
                        continue;
                    
                    _DKsToAddFromMultiSelect.Remove(dk);
                }

                _ClickIsFromMouseDown = false;
                return;
            }

            var viewModel = this.DataContext as VariablesFlyoutViewModel;
            if (viewModel is null) 
                return;
            
            // Example: Ctrl-click B, then D, and the buffer holds [B, D]. A plain click on A adds
            // A, sends [A, B, D] ordered by sName, then empties the buffer. Only the first added
            // item is used.
            if (_DKsToAddFromMultiSelect.Count > 0)
            {
                if (e.AddedItems.Count > 0 && e.AddedItems[0] is clsDataKonfig dk)
                {
                    _DKsToAddFromMultiSelect.Add(dk);
                }

                viewModel.SelectedDatakonfigs = _DKsToAddFromMultiSelect
                    .OrderBy(x => x.sName).ToList();
            
                _DKsToAddFromMultiSelect.Clear();
            }
            else
            {
                if (e.AddedItems.Count > 0 && e.AddedItems[0] is clsDataKonfig dk)
                {
                    viewModel.SelectedDatakonfigs = new List<clsDataKonfig> { dk };
                }
            }
            _ClickIsFromMouseDown = false;
        }
        
        private void DataKonfig_ListView_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            _ClickIsFromMouseDown = true;
        }

        private void DataKonfig_ListView_LostFocus(object sender, RoutedEventArgs e)
        {
            if (_ClickIsFromMouseDown)
                return;
            
            _DKsToAddFromMultiSelect.Clear();
            DataKonfig_ListView.UnselectAll();
        }

    }
}
