/*
 * Page flyout actions, numbered from LoadGlobalConfiguration (0) to CheckForCachesInSync (6).
 */
namespace PelroVan.WPF.MacroEditorV2.Enums.Flyout
{
    public enum PageFlyoutAction : int
    {
        LoadGlobalConfiguration = 0,
        AddPage,
        ImportPage,
        ExportPage,
        ExportAllPages,
        CheckForIssues,
        CheckForCachesInSync
    }
}
