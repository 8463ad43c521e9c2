/*
 * Two cache updaters for XAML schemas, one for WPF and one for Xamarin, both built on
 * AbstractSchemaCacheUpdater. Each overrides only selectors: which entries of a package
 * description to remove, which loaded schemas of an import container to add, and which sections of
 * the remove and update reports receive the outcomes. Unlike the global resource updaters, they
 * give no schema name. The work itself runs in the inherited base type.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.CacheUpdate
{
    public class WpfSchemaCacheUpdater : AbstractSchemaCacheUpdater<PMxamlEntry>
    {
        public WpfSchemaCacheUpdater(CacheUpdateServiceManager serviceManager) 
            : base(serviceManager)
        {
        }

        /// <summary>
        /// Takes the XAMLS list, while the WPF resources updater takes XAMLstyles from the same
        /// description.
        /// </summary>
        protected override IEnumerable<PMxamlEntry> GetRelevantRemoveData(clsPaketBeschreibung container) =>
            container.XAMLS;

        protected override IEnumerable<LoadingResult<PMxamlEntry, clsSchemaXAML>> GetRelevantImportData(PackageImportContainer container) =>
            container.WpfSchemas;

        protected override RemoveReport<PMxamlEntry> GetRemoveReport(CacheRemoveReport report) =>
            report.WpfSchemas;

        protected override UpdateReport<clsSchemaXAML> GetUpdateReport(CacheUpdateReport report) =>
            report.WpfSchemas;
    }

    public class XamarinSchemaCacheUpdater : AbstractSchemaCacheUpdater<PMxamarinEntry>
    {
        public XamarinSchemaCacheUpdater(CacheUpdateServiceManager serviceManager)
            : base(serviceManager)
        {
        }

        /// <summary>
        /// The Xamarin counterpart reads the XAMARIN list and reports into the XamarinSchemas
        /// sections, keeping its results apart from the WPF ones.
        /// </summary>
        protected override IEnumerable<PMxamarinEntry> GetRelevantRemoveData(clsPaketBeschreibung container) =>
            container.XAMARIN;

        protected override IEnumerable<LoadingResult<PMxamarinEntry, clsSchemaXAML>> GetRelevantImportData(PackageImportContainer container) =>
            container.XamarinSchemas;

        protected override RemoveReport<PMxamarinEntry> GetRemoveReport(CacheRemoveReport report) =>
            report.XamarinSchemas;

        protected override UpdateReport<clsSchemaXAML> GetUpdateReport(CacheUpdateReport report) =>
            report.XamarinSchemas;
    }

}
