/*
 * Gathers the per-entry outcomes of cache removals into three collections keyed by entry: removed,
 * not removed with a reason, and failed with error data. Add sorts one RemoveResult into the
 * matching collection and returns the same instance, so calls can be chained. FromSingle wraps one
 * outcome for one entry. MultipleItemsWithSingleResult applies one shared outcome to many entries
 * and marks the whole set as merged.
 */
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.CacheUpdate
{
    public class RemoveResults<TEntry> where TEntry:PMEntryBase
    {
        /// <summary>
        /// True only when MultipleItemsWithSingleResult built the set, meaning every entry carries
        /// one shared outcome rather than its own.
        /// </summary>
        public bool IsMergedResult { get; set; }

        public List<TEntry> RemovedItems { get; } = new List<TEntry>();
        public Dictionary<TEntry, string> NotRemovedItems { get; } = new Dictionary<TEntry, string>();
        public Dictionary<TEntry, Error<ErrorData>> Errors { get; } = new Dictionary<TEntry, Error<ErrorData>>();

        public RemoveResults<TEntry> Add(RemoveResult result, TEntry item)
        {
            // Each call puts the entry into one collection only. Dictionary.Add throws
            // ArgumentException if the same entry reaches NotRemovedItems or Errors twice, while
            // RemovedItems accepts duplicates.
            result.Switch(
                added => RemovedItems.Add(item),
                notRemoved => NotRemovedItems.Add(item, notRemoved.Reason),
                error => Errors.Add(item, error)
            );

            return this;
        } 
        
        public static RemoveResults<TEntry> FromSingle(RemoveResult result, TEntry item)
        {
            var removeResults = new RemoveResults<TEntry>();
            removeResults.Add(result, item);
            return removeResults;
        }

        public static RemoveResults<TEntry> MultipleItemsWithSingleResult(RemoveResult result, IEnumerable<TEntry> items)
        {
            var removeResults = new RemoveResults<TEntry>();
            foreach (var entry in items)
                removeResults.Add(result, entry);

            removeResults.IsMergedResult = true;
            return removeResults;
        }
    }
}
