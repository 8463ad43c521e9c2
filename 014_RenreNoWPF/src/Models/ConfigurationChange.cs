/*
 * Collects the configuration items found to be added, removed or updated, each wrapped as a change
 * list entry. It also keeps a running tally of how many entries touch each save type. Callers feed
 * batches through the three add methods, and each one appends to its own list and then folds the
 * batch into the tally.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SiMon_Classes;

namespace RenreNo.WPF.Models
{
    public class ConfigurationChange
    {
        /// <summary>
        /// Will be updated in the add methods below.
        /// </summary>
        public Dictionary<DevOpsSaveType, int> ChangedSaveTypes { get; } = new Dictionary<DevOpsSaveType, int>();
        public List<ChangeListItem> AddedItems { get; } = new List<ChangeListItem>();
        public List<ChangeListItem> RemovedItems { get; } = new List<ChangeListItem>();
        public List<ChangeListItem> UpdatedItems { get; } = new List<ChangeListItem>();

        /// <summary>
        /// Looks only at the three lists, not at the tally.
        /// </summary>
        public bool HasChangedData()
        {
            return AddedItems.Count != 0 || RemovedItems.Count != 0 || UpdatedItems.Count != 0;
        }


        public void AddToAddedItems(IEnumerable<IDevOpsChangeable> items)
        {
            var changeItems = items.Select(item => ChangeListItem.CreateAddedItem(item));
            AddedItems.AddRange(changeItems);
            UpdateSaveTypes(changeItems);
        }


        public void AddToRemovedItems(IEnumerable<IDevOpsChangeable> items)
        {
            var changeItems = items.Select(item => ChangeListItem.CreateRemovedItem(item));
            RemovedItems.AddRange(changeItems);
            UpdateSaveTypes(changeItems);
        }


        public void AddToUpdatedItems(IEnumerable<(IDevOpsChangeable, IDevOpsChangeable, UnequalPropertyValueInfo)> items)
        {
            var changeItems = items.Select(tuple => ChangeListItem.CreateUpdatedItem(tuple.Item1, tuple.Item2, tuple.Item3));
            UpdatedItems.AddRange(changeItems);
            UpdateSaveTypes(changeItems);
        }


        /// <summary>
        /// Counts the batch per save type and adds the counts to the running totals. For example, a
        /// batch with types A, A, B on top of an existing A of 1 makes A 3 and creates B with 1.
        /// </summary>
        private void UpdateSaveTypes(IEnumerable<ChangeListItem> items)
        {
            var saveTypeOccurrences = items.GroupBy(item => item.SaveType)
                .ToDictionary(x => x.Key, x => x.Count());
            foreach (var (key, count) in saveTypeOccurrences)
            {
                if (ChangedSaveTypes.ContainsKey(key))
                {
                    ChangedSaveTypes[key] += count;
                }
                else
                {
                    ChangedSaveTypes.Add(key, count);
                }
            }
        }

    }
}
