/*
 * Plugs Avalonia global resources into the inherited global XAML resource flow. It supplies the
 * schema name "_GlobalResources_Avalonia" and takes import and removal entries from the
 * AvaloniaResources collections. Outcomes go to the AvaloniaResources sections of the update and
 * remove reports.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.CacheUpdate;

public class AvaloniaXamlResourcesUpdater(CacheUpdateServiceManager serviceManager) : GlobalXamlResourcesUpdater<PMAvaloniaResourceEntry>(serviceManager)
{
    protected override string SchemaName => "_GlobalResources_Avalonia";
    protected override IEnumerable<LoadingResult<PMAvaloniaResourceEntry, clsSchemaXAML>> GetRelevantImportData(PackageImportContainer container) => container.AvaloniaResources;
    protected override IEnumerable<PMAvaloniaResourceEntry> GetRelevantRemoveData(clsPaketBeschreibung container) => container.AvaloniaResources;
    protected override RemoveReport<PMAvaloniaResourceEntry> GetRemoveReport(CacheRemoveReport report) => report.AvaloniaResources;
    protected override UpdateReport<clsSchemaXAML> GetUpdateReport(CacheUpdateReport report) => report.AvaloniaResources;
}
