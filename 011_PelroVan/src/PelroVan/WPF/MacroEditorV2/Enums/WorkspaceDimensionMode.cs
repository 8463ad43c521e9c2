/*
 * Workspace sizing: Dynamic (0), DynamicDinA4 (1) or Fixed (2).
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum WorkspaceDimensionMode : int
    {
        Dynamic = 0,
        DynamicDinA4,
        Fixed
    }
}
