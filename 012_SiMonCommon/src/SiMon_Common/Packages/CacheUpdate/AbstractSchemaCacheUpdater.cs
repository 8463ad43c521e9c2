/*
 * Adapts the collection updater to the cached XAML schema list. Before the base overwriteable
 * check runs, an existing schema whose bez carries a dontoverride or donotoverride tag blocks the
 * update. An update copies only the text fields.
 */
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Utility;

namespace SiMon_Common.Packages.CacheUpdate;

public abstract class AbstractSchemaCacheUpdater<TSchemaEntryType> 
    : AbstractCacheCollectionUpdater<TSchemaEntryType, clsSchemaXAML>
    where TSchemaEntryType : PMSchemaBase
{
    protected AbstractSchemaCacheUpdater(CacheUpdateServiceManager serviceManager) : base(serviceManager)
    {
    }

    protected override ICollection<clsSchemaXAML> GetCacheCollection(clsCacheBase cacheInstance) => cacheInstance.CachedSchemaXAML;

    protected override UpdatableResult CheckIfItemCanBeUpdated(
        TSchemaEntryType entry,
        clsSchemaXAML loadedItem,
        clsSchemaXAML existingItem,
        IProgress<clsDateString> progress)
    {
        string schemaName = entry.sname;
        // Tags are read from the cached item's bez, so a tag on the existing schema protects it
        // whatever the loaded item's bez says.
        var tagResult = TagFinder.GetTagFinderResult(existingItem.bez);
        if(tagResult.HasTags && (tagResult.HasTag("dontoverride") || tagResult.HasTag("donotoverride")))
        {
            string message = $"Found existing schema item with sname {schemaName}, but it is tagged with 'dont override', skipping";
            progress.Report(message, MessagePriority.Important);
            return new NotAddedOrUpdated(message);
        }

        return base.CheckIfItemCanBeUpdated(entry, loadedItem, existingItem, progress);
    }

    protected override void Update(clsSchemaXAML existingItem, clsSchemaXAML updateItem)
    {
        // Only bez and bXAML are copied; the cached object keeps its identity and every other
        // field.
        existingItem.bez = updateItem.bez;
        existingItem.bXAML = updateItem.bXAML;
    }
}
