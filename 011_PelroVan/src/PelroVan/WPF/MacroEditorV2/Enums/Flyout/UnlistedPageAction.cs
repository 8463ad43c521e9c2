/*
 * Actions on an unlisted page; Undefined (0) is the default.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums.Flyout
{
    public enum UnlistedPageAction : int
    {
        Undefined = 0,
        ExportPage,
        PreviewPage,
        RestorePage,
        ShowIssuesForPage
    }
}
