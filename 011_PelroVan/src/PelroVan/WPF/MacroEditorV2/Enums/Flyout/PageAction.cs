/*
 * Actions on a listed page; Undefined (0) is the default, and the rest are numbered 1 to 8 in
 * declaration order.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums.Flyout
{
    public enum PageAction : int
    {
        Undefined = 0,
        ActivateAllPageMacros,
        AnalysePage,
        ClearPage,
        DeactivateAllPageMacros,
        ExportPage,
        RemovePage,
        ShowIssuesForPage,
        UpdatePageProperties
    }
}
