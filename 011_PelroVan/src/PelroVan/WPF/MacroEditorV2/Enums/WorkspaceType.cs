/*
 * Workspace kind: the global configuration (0) or a single page (1).
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum WorkspaceType : int
    {
        GlobalConfiguration = 0,
        Page
    }
}
