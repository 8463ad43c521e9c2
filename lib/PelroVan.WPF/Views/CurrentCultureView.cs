/*
 * Status-bar control built in code: one TextBlock bound to the culture name with the native name
 * as tooltip. The bindings update only when the view model raises change notifications, so its
 * Refresh must run after the culture changes.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using PelroVan.WPF.ViewModels;

namespace PelroVan.WPF.Views;

/// <summary>Shows the name of the current UI culture.</summary>
public class CurrentCultureView : UserControl
{
    public CurrentCultureView(CurrentCultureViewModel viewModel)
    {
        DataContext = viewModel;
        var text = new TextBlock { Margin = new Thickness(5, 0, 5, 0), VerticalAlignment = VerticalAlignment.Center };
        text.SetBinding(TextBlock.TextProperty, new Binding(nameof(CurrentCultureViewModel.CultureName)));
        text.SetBinding(ToolTipProperty, new Binding(nameof(CurrentCultureViewModel.DisplayName)));
        Content = text;
    }

    /// <summary>
    /// Clearing the DataContext detaches the bindings from the view model.
    /// </summary>
    public void CleanUp() => DataContext = null;
}
