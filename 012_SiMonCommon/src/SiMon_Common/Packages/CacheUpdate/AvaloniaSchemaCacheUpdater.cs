/*
 * Plugs Avalonia schemas into the inherited schema update flow. Import entries come from the
 * container's AvaloniaSchemas and removal entries from the package description's AvaloniaXamls.
 * Outcomes are recorded in the AvaloniaSchemas sections of both the update and remove reports.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.CacheUpdate;

public class AvaloniaSchemaCacheUpdater(CacheUpdateServiceManager serviceManager) : AbstractSchemaCacheUpdater<PMAvaloniaSchemaEntry>(serviceManager)
{
    protected override IEnumerable<LoadingResult<PMAvaloniaSchemaEntry, clsSchemaXAML>> GetRelevantImportData(PackageImportContainer container) 
        => container.AvaloniaSchemas;
    protected override IEnumerable<PMAvaloniaSchemaEntry> GetRelevantRemoveData(clsPaketBeschreibung container) => container.AvaloniaXamls;
    protected override RemoveReport<PMAvaloniaSchemaEntry> GetRemoveReport(CacheRemoveReport report) => report.AvaloniaSchemas;
    protected override UpdateReport<clsSchemaXAML> GetUpdateReport(CacheUpdateReport report) => report.AvaloniaSchemas;
}
