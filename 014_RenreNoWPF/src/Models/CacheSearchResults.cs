/*
 * Pairs a search parameter with its list of results. IsEmpty is set at construction, and Empty is
 * built from CacheSearchParameter.EmptySearch.
 */
using System.Collections.Generic;
using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Models;

public class CacheSearchResults
{
    public static readonly CacheSearchResults Empty = new CacheSearchResults(CacheSearchParameter.EmptySearch);

    public CacheSearchResults(CacheSearchParameter searchParameter,
        List<CacheSearchResult> searchResults)
    {
        SearchParameter = searchParameter;
        SearchResults = searchResults;
        // The count is taken once, so later changes to the list do not update IsEmpty.
        IsEmpty = searchResults.Count == 0;
    }

    /// <summary>
    /// Here SearchResults stays the initialized empty list.
    /// </summary>
    public CacheSearchResults(CacheSearchParameter searchParameter)
    {
        SearchParameter = searchParameter;
        IsEmpty = true;
    }

    public List<CacheSearchResult> SearchResults { get; } = [];

    public CacheSearchParameter SearchParameter { get; }

    public bool IsEmpty { get; }
}
