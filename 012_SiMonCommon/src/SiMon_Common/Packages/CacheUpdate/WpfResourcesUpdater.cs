/*
 * Two cache updaters for global XAML resource sets, one for WPF and one for Xamarin, both built on
 * GlobalXamlResourcesUpdater. Neither adds logic of its own. Each supplies a schema name and four
 * selectors that pick its own slice: the style entries of a package description for removal, the
 * loaded resources of an import container for adding, and the matching sections of the remove and
 * update reports. The inherited base type drives the actual update and removal through these
 * overrides, so the two classes differ only in which collections and names they hand it.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.CacheUpdate
{
    public class WpfResourcesUpdater : GlobalXamlResourcesUpdater<PMxamlStyleEntry>
    {
        public WpfResourcesUpdater(CacheUpdateServiceManager serviceManager) 
            : base(serviceManager)
        {
        }

        /// <summary>
        /// Resolves to "_GlobalResources". The Xamarin updater returns "_GlobalResources_Xamarin",
        /// so the two resource sets are addressed by different schema names.
        /// </summary>
        protected override string SchemaName => SimonConstants.GlobalWpfResourcesName;

        /// <summary>
        /// Uses the XAMLstyles list, not the XAMLS list that WpfSchemaCacheUpdater removes, so
        /// styles and schemas are handled by separate updaters.
        /// </summary>
        protected override IEnumerable<PMxamlStyleEntry> GetRelevantRemoveData(clsPaketBeschreibung container) => 
            container.XAMLstyles;

        protected override IEnumerable<LoadingResult<PMxamlStyleEntry, clsSchemaXAML>> GetRelevantImportData(PackageImportContainer container) =>
            container.WpfResources;

        protected override RemoveReport<PMxamlStyleEntry> GetRemoveReport(CacheRemoveReport report) =>
            report.WpfResources;

        protected override UpdateReport<clsSchemaXAML> GetUpdateReport(CacheUpdateReport report) =>
            report.WpfResources;
    }

    public class XamarinXamlResourcesUpdater : GlobalXamlResourcesUpdater<PMxamarinStyleEntry>
    {
        public XamarinXamlResourcesUpdater(CacheUpdateServiceManager serviceManager) 
            : base(serviceManager)
        {
        }

        protected override string SchemaName => SimonConstants.GlobalXamarinResourcesName;

        protected override IEnumerable<PMxamarinStyleEntry> GetRelevantRemoveData(clsPaketBeschreibung container) =>
            container.XAMARINstyles;

        /// <summary>
        /// Both platforms load into clsSchemaXAML, so only the entry type and the chosen collection
        /// tell WPF and Xamarin resources apart.
        /// </summary>
        protected override IEnumerable<LoadingResult<PMxamarinStyleEntry, clsSchemaXAML>> GetRelevantImportData(PackageImportContainer container) =>
            container.XamarinResources;

        protected override RemoveReport<PMxamarinStyleEntry> GetRemoveReport(CacheRemoveReport report) =>
            report.XamarinResources;

        protected override UpdateReport<clsSchemaXAML> GetUpdateReport(CacheUpdateReport report) =>
            report.XamarinResources;
    }

}
