/*
 * Code-behind for a list flyout where a double-click runs the view model's
 * OpenSelectedPageCommand.
 */
using System.Windows.Controls;
using System.Windows.Input;
using CommunityToolkit.Mvvm.Input;
using SiMon_Common.MacroEditor;

namespace PelroVan.WPF.MacroEditorV2.Views.Flyouts;

public partial class ItemLimitFlyoutView : UserControl
{
    #region Constructors

    public ItemLimitFlyoutView()
    {
        InitializeComponent();
    }

    #endregion

    #region Event handlers

    private void ItemLimitListBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        // Any other DataContext, null included, makes the double-click do nothing.
        if (DataContext is not ViewModels.Flyouts.ItemLimitFlyoutViewModel vm)
            return;

        IRelayCommand openCommand = vm.OpenSelectedPageCommand;

        // The click passes no argument: both CanExecute and Execute receive null.
        if (openCommand.CanExecute(null))
            openCommand.Execute(null);
    }

    #endregion
}
