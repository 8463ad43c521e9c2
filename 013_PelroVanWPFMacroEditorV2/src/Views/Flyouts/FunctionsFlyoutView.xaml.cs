/*
 * Code-behind for a flyout that lists macro templates and works with the view model set as its
 * DataContext. Whenever DataContext is replaced, the PropertyChanged subscription moves from the
 * old view model to the new one, so only the current one can act on the list. When that view
 * model's SelectedMacroTemplate becomes null, the ListView's selection is cleared. A left mouse-up
 * on the list grid asks the view model's ExecuteTemplateActionCommand to run AddPreview.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Views.Flyouts;

public partial class FunctionsFlyoutView : UserControl
{
    #region Constructor

    public FunctionsFlyoutView()
    {
        InitializeComponent();

        // Hooked after InitializeComponent so every later DataContext swap moves the subscription.
        DataContextChanged += FunctionsFlyoutView_DataContextChanged;
    }

    #endregion

    #region Properties

    /// <summary>
    /// An explicit cast, so a DataContext of any other type throws here instead of yielding null.
    /// </summary>
    public ViewModels.Flyouts.FunctionsFlyoutViewModel? ViewModel => (ViewModels.Flyouts.FunctionsFlyoutViewModel?)DataContext;

    #endregion

    #region Private methods handling FunctionsFlyoutViewModel

    private void FunctionsFlyoutView_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
        // Unsubscribe from the old FunctionsFlyoutViewModel and subscribe to the new one

        if (e.OldValue is ViewModels.Flyouts.FunctionsFlyoutViewModel oldVm)
        {
            // Detaching keeps a replaced view model from clearing this list's selection later.
            oldVm.PropertyChanged -= ViewModel_PropertyChanged;
        }

        if (e.NewValue is ViewModels.Flyouts.FunctionsFlyoutViewModel newVm)
        {
            newVm.PropertyChanged += ViewModel_PropertyChanged;
        }
    }

    private void ViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        if (sender is not ViewModels.Flyouts.FunctionsFlyoutViewModel flyoutViewModel)
            return;

        string? propertyName = e.PropertyName;

        if (string.IsNullOrWhiteSpace(propertyName))
            return;

        // Changes to any other property are ignored.
        if (!propertyName.Equals(nameof(ViewModels.Flyouts.FunctionsFlyoutViewModel.SelectedMacroTemplate)))
            return;

        clsMacroVorlage? currentItem = flyoutViewModel.SelectedMacroTemplate;

        // Only a null selection is mirrored; a non-null template leaves the ListView as it is.
        if (currentItem == null)
            Functions_ListView.UnselectAll();
    }

    #endregion

    #region Private methods handling mouse input

    private void FunctionsListViewGridMouseUpHandler(object sender, MouseButtonEventArgs e)
    {
        if (e.ChangedButton != MouseButton.Left) return;

        if (ViewModel == null) return;

        // Right and middle buttons return above; a left release always requests AddPreview,
        // whichever item is under the pointer.
        ExecuteTemplateAction(Enums.EditorFunctionAction.AddPreview);
    }

    // Execute action
    private void ExecuteTemplateAction(Enums.EditorFunctionAction action)
    {
        if (ViewModel == null) return;

        var command = ViewModel.ExecuteTemplateActionCommand;

        // The command is asked with the same action it would run, and may refuse it, in which case
        // nothing happens.
        if (!command.CanExecute(action)) return;

        command.Execute(action);
    }

    #endregion
}
