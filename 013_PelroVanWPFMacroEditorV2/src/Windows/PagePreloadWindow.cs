/*
 * Builds a window in code that shows a page name from CurrentPageInPreloading docked at the top,
 * with CurrentWorkspace shown below. Both bindings resolve against the DataContext that the caller
 * sets.
 */
using System.Windows.Controls;
using System.Windows.Data;
using MahApps.Metro.Controls;

namespace PelroVan.WPF.MacroEditorV2.Windows
{
    /// <summary>
    /// Shows the page being preloaded and its workspace (DataContext: IPagePreloadViewModel)
    /// </summary>
    public class PagePreloadWindow : MetroWindow
    {
        public PagePreloadWindow()
        {
            Title = "Preloading pages";
            Width = 800;
            Height = 600;

            TextBlock pageName = new() { Margin = new System.Windows.Thickness(5) };
            pageName.SetBinding(TextBlock.TextProperty, new Binding("CurrentPageInPreloading"));
            ContentControl workspace = new();
            workspace.SetBinding(ContentControl.ContentProperty, new Binding("CurrentWorkspace"));

            DockPanel panel = new();
            DockPanel.SetDock(pageName, Dock.Top);
            panel.Children.Add(pageName);
            // The workspace is added last so that the DockPanel's default LastChildFill gives it
            // all the space left under the name.
            panel.Children.Add(workspace);
            Content = panel;
        }
    }
}
