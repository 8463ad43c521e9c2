/*
 * Tells regular macros (0) apart from trigger macros (1).
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum EditorMacroType : int
    {
        Regular = 0,
        Trigger
    }
}
