/*
 * Records one matching property of a cache item found by a search, with a line number. A shared
 * Empty instance marks the absence of a match.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Models;

public class CacheSearchResultDetail
{
    /// <summary>
    /// Built by the private constructor: Item and Property are null and Line is 0.
    /// </summary>
    public static readonly CacheSearchResultDetail Empty = new CacheSearchResultDetail();

    public CacheSearchResultDetail(IDevOpsChangeable item, string property, int line)
    {
        Item = item;
        Property = property;
        Line = line;
        IsEmpty = false;
    }

    private CacheSearchResultDetail()
    {
        IsEmpty = true;
    }

    public bool IsEmpty { get; }
    public IDevOpsChangeable Item { get; }
    public string Property { get; }
    public int Line { get; }
}
