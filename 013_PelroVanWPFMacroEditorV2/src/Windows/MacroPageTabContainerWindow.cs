using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using Dragablz;
using MahApps.Metro.Controls;

namespace PelroVan.WPF.MacroEditorV2.Windows
{
    /// <summary>
    /// Window for pages torn out of the editor's tab control: its tabs are the active pages of a
    /// <see cref="ViewModels.MacroPageTabContainerViewModel"/> (DataContext), below them the current workspace.
    /// </summary>
    public class MacroPageTabContainerWindow : MetroWindow
    {
        public MacroPageTabContainerWindow()
        {
            Title = "Macro editor";
            Width = 1200;
            Height = 800;

            PagesTabablzControl = new TabablzControl { DisplayMemberPath = "Header" };
            PagesTabablzControl.SetBinding(ItemsControl.ItemsSourceProperty, new Binding("ActivePages"));
            PagesTabablzControl.SetBinding(Selector.SelectedItemProperty, new Binding("SelectedActivePage") { Mode = BindingMode.TwoWay });
            InterTabController controller = new();
            controller.SetBinding(InterTabController.InterTabClientProperty, new Binding("InterTabClient"));
            PagesTabablzControl.InterTabController = controller;

            ContentControl workspace = new();
            workspace.SetBinding(ContentControl.ContentProperty, new Binding("CurrentWorkspace"));

            DockPanel panel = new();
            DockPanel.SetDock(PagesTabablzControl, Dock.Top);
            panel.Children.Add(PagesTabablzControl);
            panel.Children.Add(workspace);
            Content = panel;
        }

        /// <summary>
        /// The tab control that takes torn-out pages
        /// </summary>
        public TabablzControl PagesTabablzControl { get; }
    }
}
