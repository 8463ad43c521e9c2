/*
 * Plugs Avalonia global styles into the inherited global XAML resource flow. It supplies the
 * schema name "_GlobalStyles_Avalonia" and takes import and removal entries from the
 * AvaloniaStyles collections. Outcomes go to the AvaloniaStyles sections of the update and remove
 * reports.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.CacheUpdate;

public class AvaloniaXamlStylesUpdater(CacheUpdateServiceManager serviceManager) : GlobalXamlResourcesUpdater<PMAvaloniaStyleEntry>(serviceManager)
{
    protected override string SchemaName => "_GlobalStyles_Avalonia";
    protected override IEnumerable<LoadingResult<PMAvaloniaStyleEntry, clsSchemaXAML>> GetRelevantImportData(PackageImportContainer container) => container.AvaloniaStyles;
    protected override IEnumerable<PMAvaloniaStyleEntry> GetRelevantRemoveData(clsPaketBeschreibung container) => container.AvaloniaStyles;
    protected override RemoveReport<PMAvaloniaStyleEntry> GetRemoveReport(CacheRemoveReport report) => report.AvaloniaStyles;
    protected override UpdateReport<clsSchemaXAML> GetUpdateReport(CacheUpdateReport report) => report.AvaloniaStyles;
}
