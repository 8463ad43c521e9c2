/*
 * Groups items found added, removed and updated, each update pairing the saved and in-progress
 * item with their UnequalPropertyValueInfo.
 */
using SiMon_Classes;

namespace RenreNo.WPF.ReturnValues;
public class ChangedData<T> where T : IDevOpsChangeable
{
    public List<T> AddedItems { get; } = [];
    public List<T> RemovedItems { get; } = [];
    public List<(T savedItem, T inProgressItem, UnequalPropertyValueInfo info)> UpdatedItems { get; } = [];
}
