/*
 * Variables flyout actions; AddVariable (0) is the only value.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums.Flyout
{
    public enum VariablesFlyoutAction : int
    {
        AddVariable = 0
    }
}
