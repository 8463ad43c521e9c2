/*
 * Wraps one cache item that matched a search, together with the matching-property details. It
 * exposes the identifier, readable type and joined property names for display, plus a
 * detail-visibility flag raised through SetProperty. A shared Empty instance has no item and an
 * empty details list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SiMon_Classes;
using SiMon_Common.Models;
using RenreNo.WPF.Business;

namespace RenreNo.WPF.Models;

public class CacheSearchResult : SearchResultItem
{
    /// <summary>
    /// Built by the private constructor, so Item is null, IsEmpty is true and ResultDetails is the
    /// initialized empty list.
    /// </summary>
    public static readonly CacheSearchResult Empty = new CacheSearchResult();
    private bool _IsDetailVisible;

    public CacheSearchResult(IDevOpsChangeable item, List<CacheSearchResultDetail> resultDetails)
    {
        Item = item;
        IsEmpty = false;
        ResultDetails = resultDetails;
    }

    private CacheSearchResult()
    {
        IsEmpty = true;
    }

    public List<CacheSearchResultDetail> ResultDetails { get; } = [];

    public bool IsEmpty { get; }
    public IDevOpsChangeable Item { get; }

    /// <summary>
    /// The fallback text appears whenever Item is null, as it is for Empty.
    /// </summary>
    public string ItemIdentifier => Item?.GetIdentifier() ?? "<unknown identifier>";

    public string ReadableType => Item != null ? StringHelper.GetReadableType(Item) : "";


    public bool IsDetailVisible
    {
        get => _IsDetailVisible;
        set => SetProperty(ref _IsDetailVisible, value, nameof(IsDetailVisible));
    }

    public string ReadableDetail => BuildDetailString();

    private string BuildDetailString()
    {
        // Details with properties "Name" and "Value" give "Matching properties: Name, Value"; no
        // details give "Matching properties: ".
        var properties = ResultDetails.Select(x => x.Property);
        var propertiesString = String.Join(", ", properties);
        return "Matching properties: " + propertiesString;
    }
}
