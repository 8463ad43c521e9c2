/*
 * Groups package file infos into lists keyed by lower-cased package name or lower-cased full path,
 * depending on LookupKey. Infos that share a key, such as several versions of one package, end up
 * in the same list. Keys are lower-cased both when adding and when looking up with TryGetValue, so
 * "MyPkg" and "mypkg" find the same list.
 */
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Packages.Models;

/// <summary>
/// The non-generic form uses the base info type and keys by package name.
/// </summary>
public class PackageFileLookUp : PackageFileLookUp<PackageFileAndNameInfo>
{
    public PackageFileLookUp() : base(PackageLookupKeyType.PackageName)
    {
    }
}

public class PackageFileLookUp<T> : Dictionary<string, List<T>> where T : PackageFileAndNameInfo
{
    public PackageFileLookUp(PackageLookupKeyType lookupKey = PackageLookupKeyType.PackageName)
    {
        LookupKey = lookupKey;
    }

    public PackageFileLookUp(IEnumerable<T> infoItems, PackageLookupKeyType lookupKey = PackageLookupKeyType.PackageName) :
        this(lookupKey)
    {
        Add(infoItems);
    }

    public PackageFileLookUp(T infoItem, PackageLookupKeyType lookupKey = PackageLookupKeyType.PackageName) :
        this(lookupKey)
    {
        Add(infoItem);
    }

    /// <summary>
    /// Only applies to items added after it is set. Keys that are already stored are not rebuilt.
    /// </summary>
    public PackageLookupKeyType LookupKey { get; set; }

    public void Add(IEnumerable<T> infoItems)
    {
        foreach (var infoItem in infoItems)
        {
            Add(infoItem);
        }
    }

    public void Add(T infoItem)
    {
        // ToLower uses the current culture. A LookupKey value other than name or path throws
        // InvalidOperationException.
        var lookupKey = LookupKey switch
        {
            PackageLookupKeyType.PackageName => infoItem.PackageName.ToLower(),
            PackageLookupKeyType.PackagePath => infoItem.File.FullName.ToLower(), 
            _ => throw new InvalidOperationException()
        };
        // A new list is created the first time a key appears, and later items with the same key
        // are appended to it in insertion order.
        if (!this.TryGetValue(lookupKey, out var itemList))
        {
            itemList = new List<T>();
            this[lookupKey] = itemList;
        }
        itemList.Add(infoItem);
    }

    /// <summary>
    /// Hides the dictionary's own method with `new`. A call made through a Dictionary-typed
    /// reference, or through the indexer, skips the lower-casing and can miss keys that were given
    /// in mixed case.
    /// </summary>
    public new bool TryGetValue(string key, [NotNullWhen(true)] out List<T> values)
    {
        return base.TryGetValue(key.ToLower(), out values);
    }
}
