using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using MahApps.Metro.Controls;
using RenreNo.WPF.ViewModels;

namespace RenreNo.WPF.Views;

/// <summary>
/// The main window: until a host is connected it shows a status line; then the editor list of the
/// main view model on the left and the editor shown on the right. Key presses go to the hotkeys.
/// </summary>
public class MainWindow : MetroWindow
{
    private readonly TextBlock _Status = new() { Margin = new Thickness(8) };

    public MainWindow()
    {
        Title = "RenreNo";
        Width = 1200;
        Height = 800;
        Content = _Status;
        PreviewKeyDown += MainWindow_PreviewKeyDown;
    }

    public void SetStatus(string text) => _Status.Text = text;

    public void ShowMainView(MainViewModel viewModel)
    {
        DataContext = viewModel;
        Title = $"RenreNo - {viewModel.Cache.Identifier}";

        var pages = new ListBox { Width = 260, DisplayMemberPath = nameof(Type.Name) };
        pages.SetBinding(ItemsControl.ItemsSourceProperty, new Binding(nameof(MainViewModel.Pages)));
        pages.SetBinding(ListBox.SelectedItemProperty, new Binding(nameof(MainViewModel.SelectedPage)) { Mode = BindingMode.TwoWay });

        var content = new ContentControl { ContentTemplate = ViewModelView.Template };
        content.SetBinding(ContentProperty, new Binding(nameof(MainViewModel.CurrentViewModel)));

        var panel = new DockPanel();
        DockPanel.SetDock(pages, Dock.Left);
        panel.Children.Add(pages);
        panel.Children.Add(content);
        Content = panel;
    }

    private async void MainWindow_PreviewKeyDown(object sender, KeyEventArgs e)
    {
        if (DataContext is not MainViewModel viewModel) return;
        var modifiers = Keyboard.Modifiers;
        e.Handled = await viewModel.HandleHotkey(e.Key, modifiers.HasFlag(ModifierKeys.Control), modifiers.HasFlag(ModifierKeys.Shift), modifiers.HasFlag(ModifierKeys.Alt));
    }
}
