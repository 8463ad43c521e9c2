using MahApps.Metro.Controls;

namespace PelroVan.WPF.MacroEditorV2.Windows
{
    /// <summary>
    /// Small dialog that hosts a workspace until WPF has rendered it (see EditorWorkspaceService.RenderWorkspace)
    /// </summary>
    public class PageRenderWindow : MetroWindow
    {
        public PageRenderWindow()
        {
            ShowInTaskbar = false;
            ResizeMode = System.Windows.ResizeMode.NoResize;
        }
    }
}
