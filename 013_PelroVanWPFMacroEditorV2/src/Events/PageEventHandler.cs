/*
 * Handler signatures for page actions: clearing, analysing, updating properties, previewing,
 * exporting, restoring, removing, activating or deactivating all of a page's macros, and showing
 * its issues.
 */
using PelroVan.WPF.MacroEditorV2.Events.Arguments;

namespace PelroVan.WPF.MacroEditorV2.Events
{
    /// <summary>
    /// Every page delegate takes PageEventArgs, so they differ only by name and one method can
    /// serve several of them.
    /// </summary>
    public delegate void ClearPageHandler(object sender, PageEventArgs e);
    public delegate void AnalysePageHandler(object sender, PageEventArgs e);

    public delegate void UpdatePagePropertiesHandler(object sender, PageEventArgs e);
    public delegate void PreviewPageHandler(object sender, PageEventArgs e);

    public delegate void ExportPageHandler(object sender, PageEventArgs e);
    public delegate void RestorePageHandler(object sender, PageEventArgs e);
    public delegate void RemovePageHandler(object sender, PageEventArgs e);

    public delegate void ActivateAllPageMacrosHandler(object sender, PageEventArgs e);
    public delegate void DeactivateAllPageMacrosHandler(object sender, PageEventArgs e);

    public delegate void ShowIssuesForPageHandler(object sender, PageEventArgs e);
}
