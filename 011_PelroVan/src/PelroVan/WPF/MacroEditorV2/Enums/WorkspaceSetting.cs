/*
 * Workspace settings sections; None (0) means no section is selected.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum WorkspaceSetting : int
    {
        None = 0,
        Overview,
        Display,
        Behaviour,
        AnalyseCache,
    }
}
