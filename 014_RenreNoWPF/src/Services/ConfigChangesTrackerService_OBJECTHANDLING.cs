/*
 * Turns each section's comparison outcome into entries of the shared ConfigurationChange, widening
 * typed items to the non-generic IDevOpsChangeable. The generic sections all pass through
 * CheckAndApplyObjectHandling with a callback that does nothing.
 */
using System.Collections.ObjectModel;
using System.Linq;
using Newtonsoft.Json.Linq;
using OneOf;
using SiMon_Classes;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Models;
using RenreNo.WPF.ReturnValues;

namespace RenreNo.WPF.Services;

public partial class ConfigChangesTrackerService
{
    private void CheckAndApplyChanges<T>(OneOf<NoChange, ChangedData<T>, ConfigurationIssue> result, ref ConfigurationChange completeResult) where T : IDevOpsChangeable
    {
        // A ConfigurationIssue is only logged at debug level, so the section contributes nothing
        // and processing continues with the next one.
        if (result.TryPickT2(out var configurationIssue, out var remainder))
        {
            _Logger.LogDebug(configurationIssue.Message);
            return;            
        }
                
        // What remains is NoChange or ChangedData, and NoChange adds nothing. OfType drops nulls
        // before adding.
        if (remainder.TryPickT1(out var changedData, out _))
        {
            completeResult.AddToAddedItems(changedData.AddedItems.OfType<IDevOpsChangeable>());
            completeResult.AddToRemovedItems(changedData.RemovedItems.OfType<IDevOpsChangeable>());
            completeResult.AddToUpdatedItems(changedData.UpdatedItems.Select(x => ((IDevOpsChangeable)x.Item1, (IDevOpsChangeable)x.Item2, x.Item3)));
        }
    }

    private void CheckAndApplyObjectHandling<T>(ObservableCollection<T> collection, string identifier, JObject data, ref ConfigurationChange completeResult) where T: IDevOpsChangeable<T>
    {
        var result = GetConfigDataChanges(collection, data, identifier,
            ConsumeCollectionItems);
        
        CheckAndApplyChanges(result, ref completeResult);
    }

    /// <summary>
    /// Serves as the callback, so received items reach the comparison unchanged.
    /// </summary>
    private static void ConsumeCollectionItems<T>(ObservableCollection<T> collectionItems)
    {
    }
}
