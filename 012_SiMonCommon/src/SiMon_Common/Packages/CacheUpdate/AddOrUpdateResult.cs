/*
 * Holds the outcome of adding one cache entry, which is exactly one of Added, Updated,
 * NotAddedOrUpdated with a reason, or an error, and collects such outcomes per loaded item. Add
 * files an item into the list or dictionary that matches its outcome. FromSingle wraps a single
 * outcome, while MultipleItemsWithSingleResult files every item under one shared outcome and marks
 * the collection as merged.
 */
using OneOf.Types;
using OneOf;
using SiMon_Classes;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.CacheUpdate;

[GenerateOneOf]
public partial class AddOrUpdateResult : OneOfBase<Added, Updated, NotAddedOrUpdated, Error<ErrorData>>;

public class AddOrUpdateResults<TEntry, TSimonType> where TEntry : PMEntryBase
{
    public List<LoadingResult<TEntry, TSimonType>> AddedItems { get; } = [];
    public List<LoadingResult<TEntry, TSimonType>> UpdatedItems { get; } = [];
    /// <summary>
    /// These dictionaries are keyed by the item, so filing the same item twice as not added or as
    /// an error throws from Dictionary.Add; the two lists accept duplicates.
    /// </summary>
    public Dictionary<LoadingResult<TEntry, TSimonType>, string> NotAddedOrUpdatedItems { get; } = [];
    public Dictionary<LoadingResult<TEntry, TSimonType>, Error<ErrorData>> Errors { get; } = [];

    /// <summary>
    /// Whether this <see cref="AddOrUpdateResults{TEntry,TSimonType}"/> object is
    /// the result of multiple function parts combined into one. For example when adding a macrocode script which consists
    /// of 6 steps.
    /// </summary>
    public bool IsMergedResult { get; set; }

    public AddOrUpdateResults<TEntry, TSimonType> Add(AddOrUpdateResult result,
        LoadingResult<TEntry, TSimonType> item)
    {
        result.Switch(
            added => AddedItems.Add(item),
            updated => UpdatedItems.Add(item),
            notAddedOrUpdated => NotAddedOrUpdatedItems.Add(item, notAddedOrUpdated.Reason),
            error => Errors.Add(item, error));

        return this;
    }

    public static AddOrUpdateResults<TEntry, TSimonType> FromSingle(AddOrUpdateResult result,
        LoadingResult<TEntry, TSimonType> item)
    {
        var results = new AddOrUpdateResults<TEntry, TSimonType>();
        results.Add(result, item);
        return results;
    }

    public static AddOrUpdateResults<TEntry, TSimonType> MultipleItemsWithSingleResult(AddOrUpdateResult result,
        IEnumerable<LoadingResult<TEntry, TSimonType>> items)
    {
        var results = new AddOrUpdateResults<TEntry, TSimonType>();

        foreach (var item in items)
            results.Add(result, item);

        // This flag is set even when items is empty, so a merged result can have all four
        // collections empty.
        results.IsMergedResult = true;

        return results;
    }
}
