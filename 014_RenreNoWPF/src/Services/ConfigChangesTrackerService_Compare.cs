using OneOf;
using SiMon_Classes;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.ReturnValues;

namespace RenreNo.WPF.Services;

public partial class ConfigChangesTrackerService
{
    /// <summary>
    /// Compares the items by identifier: those only in the local (cached) dictionary are added, those
    /// only in the host's dictionary are removed, and those in both whose shallow comparison fails are
    /// updated (saved = the host's item, in progress = the local one).
    /// </summary>
    public static OneOf<NoChange, ChangedData<T>, ConfigurationIssue> GetConfigDataChanges<T>(IDictionary<string, T> localItems, IDictionary<string, T> hostItems)
        where T : IDevOpsChangeable<T>
    {
        var changes = new ChangedData<T>();
        foreach (var (identifier, localItem) in localItems)
        {
            if (!hostItems.TryGetValue(identifier, out var hostItem))
            {
                changes.AddedItems.Add(localItem);
                continue;
            }

            if (hostItem.ShallowEquals(localItem).TryPickT1(out var info, out _))
                changes.UpdatedItems.Add((hostItem, localItem, info));
        }

        changes.RemovedItems.AddRange(hostItems.Where(x => !localItems.ContainsKey(x.Key)).Select(x => x.Value));

        if (changes.AddedItems.Count == 0 && changes.RemovedItems.Count == 0 && changes.UpdatedItems.Count == 0)
            return NoChange.Default;
        return changes;
    }
}
