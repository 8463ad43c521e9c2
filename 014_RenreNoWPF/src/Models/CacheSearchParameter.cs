/*
 * Holds the options for a cache text search: the text, its match mode, and two optional
 * restrictions, either to the identifier or to a set of searchable types. The text and mode are
 * fixed at construction. The Limit methods then mutate the instance and raise TextSearchIsLimited.
 */
using System.Collections.Generic;
using System.Linq;
using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Models;

public class CacheSearchParameter
{
    /// <summary>
    /// A single shared instance, so calling a Limit method on it changes it for every holder.
    /// </summary>
    public static readonly CacheSearchParameter EmptySearch = new CacheSearchParameter();

    public string TextSearch { get; } = "";
    public List<SearchableType> SearchTypes { get; } = [];

    public CacheSearchParameter(string textSearch = "", TextSearchMode textSearchMode = TextSearchMode.Default)
    {
        TextSearch = textSearch;
        TextSearchMode = textSearchMode;
    }

    /// <summary>
    /// Sets both flags but leaves SearchTypes as it is.
    /// </summary>
    public void LimitSearchToIdentifierOnly()
    {
        TextSearchIsLimited = true;
        SearchOnlyInIdentifier = true;
    }

    public void LimitSearchToTypes(params SearchableType[] types)
    {
        // With null or no types, the parameter is left unchanged and TextSearchIsLimited keeps its
        // current value.
        if (types is null || types.Length == 0)
        {
            return;
        }

        TextSearchIsLimited = true;
        // Distinct removes repeats within one call only. Calling with (A, A) and then (A) leaves
        // SearchTypes as [A, A].
        SearchTypes.AddRange(types.Distinct());
    }

    public void LimitSearchToTypes(IEnumerable<SearchableType> types)
    {
        // The sequence is enumerated by Any and again by Distinct, so a lazily produced sequence
        // runs twice.
        if (types is null || !types.Any())
        {
            return;
        }

        TextSearchIsLimited = true;
        SearchTypes.AddRange(types.Distinct());
    }

    public TextSearchMode TextSearchMode { get; }
    public bool TextSearchIsLimited { get; private set; } = false;
    public bool SearchOnlyInIdentifier { get; private set; } = false;
}
