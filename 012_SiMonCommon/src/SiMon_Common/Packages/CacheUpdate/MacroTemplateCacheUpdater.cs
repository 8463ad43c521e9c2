/*
 * Adapts the generic collection updater to macro templates, wiring the cache's
 * CachedMacroVorlagen, the container's MacroTemplates and the MacroTemplates report sections into
 * the add and remove handling of the base class.
 */
using OneOf;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_Classes;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;
using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.Packages.CacheUpdate
{
    public class MacroTemplateCacheUpdater : AbstractCacheCollectionUpdater<PMmacroTemplateEntry, clsMacroVorlage>
    {
        public MacroTemplateCacheUpdater(CacheUpdateServiceManager serviceManager) : base(serviceManager) { }

        protected override ICollection<clsMacroVorlage> GetCacheCollection(clsCacheBase cacheInstance) => cacheInstance.CachedMacroVorlagen;

        protected override IEnumerable<LoadingResult<PMmacroTemplateEntry, clsMacroVorlage>> GetRelevantImportData(PackageImportContainer container)
            => container.MacroTemplates;

        protected override IEnumerable<PMmacroTemplateEntry> GetRelevantRemoveData(clsPaketBeschreibung container)
            => container.MacroTemplates;

        protected override RemoveReport<PMmacroTemplateEntry> GetRemoveReport(CacheRemoveReport report)
            => report.MacroTemplates;

        protected override UpdateReport<clsMacroVorlage> GetUpdateReport(CacheUpdateReport report)
            => report.MacroTemplates;

        /// <summary>
        /// The macro text and its XAML are both copied onto the cached template, so the two stay in
        /// step; the other fields of the cached object are left as they were.
        /// </summary>
        protected override void Update(clsMacroVorlage existingItem, clsMacroVorlage updateItem)
        {
            existingItem.MacroText = updateItem.MacroText;
            existingItem.MacroXAML = updateItem.MacroXAML;
        }
    }
}
