/*
 * Sorts the items of an add-or-update operation into added, updated, skipped and failed lists.
 */
namespace SiMon_Common.Packages.Models;

public class UpdateReport<T>
{
    /// <summary>
    /// Built lazily on each enumeration, listing all added items before the updated ones as the
    /// lists stand at that moment.
    /// </summary>
    public IEnumerable<T> AddedOrUpdated => Added.Concat(Updated);

    public List<T> Added { get; } = [];
    public List<T> Updated { get; } = [];
    public List<NotAddedOrUpdated<T>> NotAddedOrUpdated { get; } = [];
    public List<ErrorItem<T>> Errors { get; } = [];
}
