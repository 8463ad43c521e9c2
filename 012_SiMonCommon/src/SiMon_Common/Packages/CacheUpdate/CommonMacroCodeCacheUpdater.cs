/*
 * Keeps package macro code as text inside the cached system entry named "macrocode", giving each
 * package its own #Region block named after the package. Adding strips that package's existing
 * region through CommonMacroCodePackageCleaner and then appends a fresh region with each item's
 * code. It reports Added when nothing was stripped and Updated otherwise. Removing strips the
 * region and reports Removed or NotRemoved. All items of a package share one region, so every
 * overload computes one outcome. The collection overloads then apply that outcome to each item,
 * and Remove acts on the package named in the settings, not on the entry passed in.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Models;
using System.Text;
using SiMon_Common.Packages.Cleaner;
using SiMon_Common.ReturnValues;
using OneOf;
using OneOf.Types;
using System.Threading.Tasks;

namespace SiMon_Common.Packages.CacheUpdate;

public class CommonMacroCodeCacheUpdater(CacheUpdateServiceManager serviceManager) : AbstractCacheUpdater<PMallgMacroCodeEntry, clsCommonMacroCode>(serviceManager)
{
    public override async Task<AddOrUpdateResults<PMallgMacroCodeEntry, clsCommonMacroCode>>
        Add(LoadingResult<PMallgMacroCodeEntry, clsCommonMacroCode> item, CacheUpdateSettings settings)
    {
        // The item is wrapped in a one-element collection, so the region written holds only this
        // item's code.
        var result = AddOrReplaceCommonMacroCode([item], settings);
        // All the work above is synchronous; awaiting an already completed task returns at once.
        await Task.CompletedTask;
        return AddOrUpdateResults<PMallgMacroCodeEntry, clsCommonMacroCode>.FromSingle(result, item);
    }

    public override async Task<AddOrUpdateResults<PMallgMacroCodeEntry, clsCommonMacroCode>>
        Add(IEnumerable<LoadingResult<PMallgMacroCodeEntry, clsCommonMacroCode>> items, CacheUpdateSettings settings)
    {
        var result = AddOrReplaceCommonMacroCode(items, settings);
        await Task.CompletedTask;
        return AddOrUpdateResults<PMallgMacroCodeEntry, clsCommonMacroCode>.MultipleItemsWithSingleResult(result, items);
    }

    public override async Task<RemoveResults<PMallgMacroCodeEntry>>
        Remove(PMallgMacroCodeEntry item, CacheUpdateSettings settings)
    {
        // The item argument only labels the result; the region removed is chosen by
        // settings.PackageInfo.PaketName.
        var result = FindAndRemoveCommonMacroCode(settings);
        await Task.CompletedTask;
        return RemoveResults<PMallgMacroCodeEntry>.FromSingle(result, item);
    }

    public override async Task<RemoveResults<PMallgMacroCodeEntry>>
        Remove(IEnumerable<PMallgMacroCodeEntry> items, CacheUpdateSettings settings)
    {
        var result = FindAndRemoveCommonMacroCode(settings);
        await Task.CompletedTask;
        return RemoveResults<PMallgMacroCodeEntry>.MultipleItemsWithSingleResult(result, items);
    }

    internal AddOrUpdateResult AddOrReplaceCommonMacroCode(IEnumerable<LoadingResult<PMallgMacroCodeEntry, clsCommonMacroCode>> items, CacheUpdateSettings settings)
    {
        var storageResults = FindXnSystemStorage();
        // When the storage entry is missing, the error converts implicitly into AddOrUpdateResult
        // and the cache is left unchanged.
        if (!storageResults.TryPickT0(out var storage, out var error))
            return error;

        var packageId = settings.PackageInfo.PaketName;
        var progress = settings.Progress;
        var previousContent = storage.WERTTEXT;

        var cleanedContent = CommonMacroCodePackageCleaner.FindAndRemovePackageRegion(previousContent, packageId, progress);

        // Equal hashes mean the cleaner found no region to strip, so the package is new and counts
        // as Added. For example, "A" plus an existing "Demo" region cleans to "A", the hashes
        // differ, and the result is Updated. Null before and after also compares equal, giving
        // Added.
        var isAdded = cleanedContent?.GetHashCode() == previousContent?.GetHashCode();

        var newContent = new StringBuilder();
        newContent.AppendLine(cleanedContent);
        newContent.AppendLine();
        // For package "Demo" this writes #Region "Demo". The closing line written below is #End
        // Region '"Demo"', where the apostrophe starts a trailing comment in Visual Basic syntax.
        newContent.AppendFormat("#Region \"{0}\"", packageId).AppendLine();

        // Code blocks appear in enumeration order, each preceded by a blank line; the entry half
        // of each pair is not used.
        foreach (var (item, macroCode) in items)
        {
            var code = macroCode.Code;

            newContent.AppendLine();
            newContent.AppendLine(code);
        }

        newContent.AppendLine();
        newContent.AppendFormat("#End Region '\"{0}\"", packageId).AppendLine();
        newContent.AppendLine();

        // The new text is assigned on the cached entry object itself.
        storage.WERTTEXT = newContent.ToString();

        return isAdded
            ? new Added()
            : new Updated();
    }

    internal RemoveResult FindAndRemoveCommonMacroCode(CacheUpdateSettings settings)
    {
        var storageResults = FindXnSystemStorage();
        if (!storageResults.TryPickT0(out var storage, out var error))
            return error;

        var previousContent = storage.WERTTEXT;

        var cleanedContent = FindAndRemoveCommonMacroCode(previousContent, settings);

        // Unchanged content yields NotRemoved. This includes blank stored text, which the static
        // overload returns untouched. WERTTEXT is still reassigned in that case, with the same
        // value.
        var isRemoved = previousContent?.GetHashCode() != cleanedContent?.GetHashCode();

        storage.WERTTEXT = cleanedContent;

        return isRemoved
            ? new Removed()
            : new NotRemoved("Did not find package region");
    }

    internal static string FindAndRemoveCommonMacroCode(string codeString, CacheUpdateSettings settings)
    {
        // Null, empty or whitespace-only text is returned as is, without calling the cleaner.
        if (string.IsNullOrWhiteSpace(codeString))
            return codeString;

        var package = settings.PackageInfo.PaketName;
        var progress = settings.Progress;

        var cleanedContent = CommonMacroCodePackageCleaner.FindAndRemovePackageRegion(codeString, package, progress);
        return cleanedContent;
    }

    private OneOf<clsXNSystem, Error<ErrorData>> FindXnSystemStorage()
    {
        const string macroCodeId = "macrocode";

        // The match ignores case, so "MacroCode" is found too; if several entries match, only the
        // first is used.
        var storage = _Cache.CachedXNSystem.FirstOrDefault(x => string.Equals(x.BEZ, macroCodeId, StringComparison.InvariantCultureIgnoreCase));

        // The message is turned into an error by AsError and then converted implicitly into the
        // OneOf result, as is the found entry.
        return storage is null
            ? "Could not find xnsystem entry for custom macro code".AsError()
            : storage;
    }

    protected override IEnumerable<LoadingResult<PMallgMacroCodeEntry, clsCommonMacroCode>>
        GetRelevantImportData(PackageImportContainer container) => container.CommonMacroCode;

    protected override IEnumerable<PMallgMacroCodeEntry> GetRelevantRemoveData(clsPaketBeschreibung container) => container.allgMacroCode;
    protected override UpdateReport<clsCommonMacroCode> GetUpdateReport(CacheUpdateReport report) => report.CommonMacroCode;
    protected override RemoveReport<PMallgMacroCodeEntry> GetRemoveReport(CacheRemoveReport report) => report.CommonMacroCode;
}
