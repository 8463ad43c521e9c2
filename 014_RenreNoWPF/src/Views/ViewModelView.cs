using System.Collections;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using RenreNo.WPF.ViewModels;

namespace RenreNo.WPF.Views;

/// <summary>
/// The plainest view of an editor's view model: its name, its latest log line, a button for each of
/// its commands (public ICommand properties) and a tab with a grid for each of its item collections
/// (public collection properties, the activity log among them); the macro editor shows 013's
/// workspace instead of the grids. Built in code whenever the shown view model changes.
/// </summary>
public class ViewModelView : UserControl
{
    public static readonly DataTemplate Template = new() { VisualTree = new FrameworkElementFactory(typeof(ViewModelView)) };

    public ViewModelView()
    {
        DataContextChanged += (_, e) => Content = e.NewValue == null ? null : Build(e.NewValue);
    }

    private static DockPanel Build(object viewModel)
    {
        var header = new TextBlock { FontSize = 18, Margin = new Thickness(8), Text = viewModel.GetType().Name };

        var latest = new TextBlock { Margin = new Thickness(8, 0, 8, 8) };
        latest.SetBinding(TextBlock.TextProperty, new Binding($"{nameof(DevOpsViewModelBase.LatestLogItem)}.StringValue"));

        var properties = viewModel.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(x => x.GetIndexParameters().Length == 0).ToList();
        var commands = new WrapPanel { Margin = new Thickness(4) };
        foreach (var property in properties.Where(x => typeof(ICommand).IsAssignableFrom(x.PropertyType)))
        {
            var button = new Button { Content = property.Name.Replace("Command", ""), Margin = new Thickness(4) };
            button.SetBinding(ButtonBase.CommandProperty, new Binding(property.Name));
            commands.Children.Add(button);
        }

        UIElement items;
        if (viewModel is MacroEditorViewModel)
        {
            var workspace = new ContentControl();
            workspace.SetBinding(ContentProperty, new Binding($"{nameof(MacroEditorViewModel.MacroEditorControlViewModel)}.CurrentWorkspace"));
            items = workspace;
        }
        else
        {
            var tabs = new TabControl();
            foreach (var property in properties.Where(x => x.PropertyType != typeof(string) && typeof(IEnumerable).IsAssignableFrom(x.PropertyType)))
            {
                var grid = new DataGrid { AutoGenerateColumns = true };
                grid.SetBinding(ItemsControl.ItemsSourceProperty, new Binding(property.Name));
                tabs.Items.Add(new TabItem { Header = property.Name, Content = grid });
            }
            items = tabs;
        }

        var panel = new DockPanel();
        DockPanel.SetDock(header, Dock.Top);
        DockPanel.SetDock(latest, Dock.Top);
        DockPanel.SetDock(commands, Dock.Top);
        panel.Children.Add(header);
        panel.Children.Add(latest);
        panel.Children.Add(commands);
        panel.Children.Add(items);
        return panel;
    }
}
