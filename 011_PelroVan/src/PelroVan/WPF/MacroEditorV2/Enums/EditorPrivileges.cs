/*
 * Two editor privilege levels, Basic (0) and High (1).
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum EditorPrivileges
    {
        Basic = 0,
        High = 1
    }
}
