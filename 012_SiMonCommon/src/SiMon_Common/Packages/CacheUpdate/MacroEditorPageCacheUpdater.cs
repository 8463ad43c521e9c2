/*
 * Declines every add and remove request for macro editor pages while still giving a result for the
 * items passed in. Each of the four operations returns a not-added or not-removed result with a
 * fixed message and never touches the cache. The data and report accessors still point at the
 * MacroEditorPages sections of the container, the package description and both reports.
 */
using OneOf;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_Classes;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;
using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.Packages.CacheUpdate
{
    public class MacroEditorPageCacheUpdater : AbstractCacheUpdater<PMmacroEditorPageEntry, EditorPageExport>
    {
        public MacroEditorPageCacheUpdater(CacheUpdateServiceManager serviceManager) : base(serviceManager) { }

        public override async Task<AddOrUpdateResults<PMmacroEditorPageEntry, EditorPageExport>> Add(IEnumerable<LoadingResult<PMmacroEditorPageEntry, EditorPageExport>> items, CacheUpdateSettings settings)
        {
            // Awaiting an already completed task only satisfies the async signature; the method
            // finishes synchronously.
            await Task.CompletedTask;
            // All items passed in share this one refusal message; none of them is looked up in the
            // cache.
            return AddOrUpdateResults<PMmacroEditorPageEntry, EditorPageExport>.MultipleItemsWithSingleResult(
                "Adding macro editor pages from packages is not supported in this version".AsNotAddedOrUpdated(),
                items);
        }

        /// <summary>
        /// The single-item form gives the same refusal, built through FromSingle for one item.
        /// </summary>
        public override async Task<AddOrUpdateResults<PMmacroEditorPageEntry, EditorPageExport>> Add(LoadingResult<PMmacroEditorPageEntry, EditorPageExport> item, CacheUpdateSettings settings)
        {
            await Task.CompletedTask;
            return AddOrUpdateResults<PMmacroEditorPageEntry, EditorPageExport>.FromSingle(
                "Adding macro editor pages from packages is not supported in this version".AsNotAddedOrUpdated(),
                item);
        }

        /// <summary>
        /// Removal is refused the same way, with a not-removed result instead of a not-added one.
        /// </summary>
        public override async Task<RemoveResults<PMmacroEditorPageEntry>> Remove(IEnumerable<PMmacroEditorPageEntry> items, CacheUpdateSettings settings)
        {
            await Task.CompletedTask;
            return RemoveResults<PMmacroEditorPageEntry>.MultipleItemsWithSingleResult(
                "Removing macro editor pages from packages is not supported in this version".AsNotRemoved(),
                items);
        }

        public override async Task<RemoveResults<PMmacroEditorPageEntry>> Remove(PMmacroEditorPageEntry item, CacheUpdateSettings settings)
        {
            await Task.CompletedTask;
            return RemoveResults<PMmacroEditorPageEntry>.FromSingle(
                "Removing macro editor pages from packages is not supported in this version".AsNotRemoved(),
                item);
        }

        /// <summary>
        /// These accessors are still supplied because the base class requires them, even though the
        /// operations above never use their data.
        /// </summary>
        protected override IEnumerable<LoadingResult<PMmacroEditorPageEntry, EditorPageExport>> GetRelevantImportData(PackageImportContainer container)
          => container.MacroEditorPages;

        protected override IEnumerable<PMmacroEditorPageEntry> GetRelevantRemoveData(clsPaketBeschreibung container)
            => container.MacroEditorPages;

        protected override RemoveReport<PMmacroEditorPageEntry> GetRemoveReport(CacheRemoveReport report)
            => report.MacroEditorPages;

        protected override UpdateReport<EditorPageExport> GetUpdateReport(CacheUpdateReport report)
            => report.MacroEditorPages;
    }
}
