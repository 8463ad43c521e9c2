/*
 * Keeps all resources of one package inside a single storage schema, named by SchemaName, as a
 * region marked with the package name. Adding first strips that package's old region through
 * GlobalXamlResourcePackageCleaner, then appends a fresh region holding each item's bXAML.
 * Removing only strips the region. Batch calls produce one result, which is applied to every item.
 * The storage schema is always looked up in the injected cache and is created empty if it is
 * absent.
 */
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Packages.Cleaner;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;
using System.Text;

namespace SiMon_Common.Packages.CacheUpdate;

public abstract class GlobalXamlResourcesUpdater<TEntry> : AbstractCacheUpdater<TEntry, clsSchemaXAML>
    where TEntry : PMXamlResourceEntry
{
    protected abstract string SchemaName {get;}

    protected GlobalXamlResourcesUpdater(CacheUpdateServiceManager serviceManager) : base(serviceManager)
    {

    }

    public override async Task<AddOrUpdateResults<TEntry, clsSchemaXAML>> Add(
        LoadingResult<TEntry, clsSchemaXAML> item,
        CacheUpdateSettings settings)
    {
        var result = AddOrReplaceResource([item], settings);
        await Task.CompletedTask;
        return AddOrUpdateResults<TEntry, clsSchemaXAML>.FromSingle(result, item);
    }
    public override async Task<AddOrUpdateResults<TEntry, clsSchemaXAML>> Add(
        IEnumerable<LoadingResult<TEntry, clsSchemaXAML>> items,
        CacheUpdateSettings settings)
    {
        var result = AddOrReplaceResource(items, settings);
        await Task.CompletedTask;
        return AddOrUpdateResults<TEntry, clsSchemaXAML>.MultipleItemsWithSingleResult(result, items);
    }
    public override async Task<RemoveResults<TEntry>> Remove(TEntry item, CacheUpdateSettings settings)
    {
        // The entry itself is not inspected; the region to remove is chosen by
        // settings.PackageInfo.PaketName.
        var result = FindAndRemovePackageRegion(settings);
        await Task.CompletedTask;
        return RemoveResults<TEntry>.FromSingle(result, item);
    }
    public override async Task<RemoveResults<TEntry>> Remove(IEnumerable<TEntry> items, CacheUpdateSettings settings)
    {
        var result = FindAndRemovePackageRegion(settings);
        await Task.CompletedTask;
        return RemoveResults<TEntry>.MultipleItemsWithSingleResult(result, items);
    }

    internal AddOrUpdateResult AddOrReplaceResource(
        IEnumerable<LoadingResult<TEntry, clsSchemaXAML>> items,
        CacheUpdateSettings settings)
    {
        clsSchemaXAML storageSchema = FindStorageSchema();
        string packageName = settings.PackageInfo.PaketName;
        var progress = settings.Progress;

        string baseCode = storageSchema.bXAML;
        // Clear out potential old code
        string updatedCode = GlobalXamlResourcePackageCleaner.FindAndRemovePackageRegion(baseCode, packageName, progress);
        // Equal hash codes mean the cleaner removed nothing, so no earlier region existed and the
        // result is Added. For example, an empty schema gives Added, while a schema already
        // holding the package's region gives Updated.
        bool isNewCode = updatedCode.GetHashCode() == baseCode.GetHashCode();

        StringBuilder codeBuilder = new();
        codeBuilder.AppendLine(updatedCode);
        codeBuilder.AppendLine();
        // For a package named PkgA, the markers become <!--#region "PkgA"--> and <!--#endregion
        // "PkgA"-->, which is the shape the cleaner searches for.
        codeBuilder.AppendFormat(
            @"<!--#region ""{0}""-->",
            packageName).AppendLine();

        foreach (var itemWithConfig in items)
        {
            // Only the schema's bXAML is written, in enumeration order, each block preceded by a
            // blank line; the config entry is not used.
            var (config, schema) = itemWithConfig;
            var xaml = schema.bXAML;
            codeBuilder.AppendLine();
            codeBuilder.AppendLine(xaml);
        }

        codeBuilder.AppendLine();
        codeBuilder.AppendFormat(
            @"<!--#endregion ""{0}""-->",
            packageName).AppendLine();

        storageSchema.bXAML = codeBuilder.ToString();
        return isNewCode ? new Added() : new Updated();
    }
    internal RemoveResult FindAndRemovePackageRegion(CacheUpdateSettings settings)
    {
        var schemaToUpdate = FindStorageSchema();
        string originalCode = schemaToUpdate.bXAML;

        string updatedCode = FindAndRemovePackageRegion(originalCode, settings);
        // A changed hash means a region was found and stripped; the schema text is written back
        // either way.
        bool codeChanged = originalCode.GetHashCode() != updatedCode.GetHashCode();

        schemaToUpdate.bXAML = updatedCode;
        return codeChanged ? new Removed() : new NotRemoved("Did not find package region");
    }

    internal string FindAndRemovePackageRegion(string codeString, CacheUpdateSettings settings)
    {
        // Blank or whitespace text is returned unchanged without calling the cleaner.
        if (string.IsNullOrWhiteSpace(codeString))
            return codeString;

        var currentTag = settings.PackageInfo.PaketName;
        var progress = settings.Progress;

        string resultCode = GlobalXamlResourcePackageCleaner.FindAndRemovePackageRegion(codeString, currentTag, progress);
        return resultCode;
    }

    private clsSchemaXAML FindStorageSchema()
    {
        string schemaName = SchemaName;
        // The name match is case-sensitive. When nothing matches, an empty schema is created and
        // added to the cache, even during a removal.
        clsSchemaXAML? schemaToUpdate = _Cache.CachedSchemaXAML.FirstOrDefault(x => string.Equals(x.sName, schemaName));
        if (schemaToUpdate == null)
        {
            schemaToUpdate = new clsSchemaXAML()
            {
                sName = schemaName,
                bez = schemaName,
                bXAML = ""
            };
            _Cache.CachedSchemaXAML.Add(schemaToUpdate);
        }
        return schemaToUpdate;
    }
}
