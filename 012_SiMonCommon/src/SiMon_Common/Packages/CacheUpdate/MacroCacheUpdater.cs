/*
 * Adapts the generic collection updater to macros, wiring the cache's CachedMacros, the
 * container's Macros and the Macros sections of the update and remove reports into the add and
 * remove handling of the base class.
 */
using OneOf;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_Classes;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;
using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.Packages.CacheUpdate
{
    public class MacroCacheUpdater : AbstractCacheCollectionUpdater<PMmacroEntry, clsMacro>
    {
        public MacroCacheUpdater(CacheUpdateServiceManager serviceManager) : base(serviceManager) { }

        protected override ICollection<clsMacro> GetCacheCollection(clsCacheBase cacheInstance) => cacheInstance.CachedMacros;

        protected override IEnumerable<LoadingResult<PMmacroEntry, clsMacro>> GetRelevantImportData(PackageImportContainer container)
            => container.Macros;

        protected override IEnumerable<PMmacroEntry> GetRelevantRemoveData(clsPaketBeschreibung container)
            => container.Macros;

        protected override UpdateReport<clsMacro> GetUpdateReport(CacheUpdateReport report)
            => report.Macros;

        protected override RemoveReport<PMmacroEntry> GetRemoveReport(CacheRemoveReport report)
            => report.Macros;

        protected override void Update(clsMacro existingItem, clsMacro updateItem)
        {
            // Only the macro text is copied; the existing object stays in the cache, so its other
            // fields and its identity are kept.
            existingItem.MacroText = updateItem.MacroText;
        }
    }
}
