/*
 * Variable actions; Undefined (0) is the default when none applies.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum EditorVariableAction : int
    {
        Undefined = 0,
        AddVariable,
    }
}
