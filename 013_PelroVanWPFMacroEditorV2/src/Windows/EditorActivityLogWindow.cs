/*
 * Builds the window in code. A list bound to Activities sits above a bottom row of Clear and Save
 * buttons bound to the matching commands. All bindings are path strings resolved against the
 * DataContext, so they take effect only once a DataContext with those names is set.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using MahApps.Metro.Controls;

namespace PelroVan.WPF.MacroEditorV2.Windows
{
    /// <summary>
    /// The editor's activity log with clear and save buttons (DataContext: IEditorActivityLogViewModel)
    /// </summary>
    public class EditorActivityLogWindow : MetroWindow
    {
        public EditorActivityLogWindow()
        {
            Title = "Activity log";
            Width = 800;
            Height = 500;

            ListBox activities = new();
            activities.SetBinding(ItemsControl.ItemsSourceProperty, new Binding("Activities"));

            Button clear = new() { Content = "Clear", Margin = new Thickness(5) };
            clear.SetBinding(Button.CommandProperty, new Binding("ClearActivitiesCommand"));
            Button save = new() { Content = "Save to file", Margin = new Thickness(5) };
            save.SetBinding(Button.CommandProperty, new Binding("SaveActivitiesToFileCommand"));

            StackPanel buttons = new() { Orientation = Orientation.Horizontal };
            buttons.Children.Add(clear);
            buttons.Children.Add(save);

            DockPanel panel = new();
            DockPanel.SetDock(buttons, Dock.Bottom);
            panel.Children.Add(buttons);
            // DockPanel lets its last child fill the remaining space, so the list must be added
            // after the buttons docked at the bottom.
            panel.Children.Add(activities);
            Content = panel;
        }
    }
}
