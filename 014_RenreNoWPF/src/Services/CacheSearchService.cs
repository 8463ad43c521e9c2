/*
 * SearchAsync hands Search to Task.Run, so the search runs on a worker thread. Search gathers the
 * items of each requested type from the cache through GetItems. It keeps an item only when
 * FindMatches reports at least one hit for it. FindMatches checks the identifier first, then the
 * item's string properties, and IsMatch picks the comparison from the search mode.
 */
using System.Reflection;
using System.Text.RegularExpressions;
using SiMon_Classes;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Services;

/// <summary>
/// Searches the items of the cache for a text: in their identifiers and, unless the search is
/// limited to identifiers, line by line in their text properties.
/// </summary>
public class CacheSearchService(DevOpsCache cache)
{
    private readonly DevOpsCache _Cache = cache;

    public Task<CacheSearchResults> SearchAsync(CacheSearchParameter parameter)
    {
        return Task.Run(() => Search(parameter));
    }

    private CacheSearchResults Search(CacheSearchParameter parameter)
    {
        // A null or empty search text returns a result with no matches instead of matching every
        // item.
        if (string.IsNullOrEmpty(parameter.TextSearch))
            return new CacheSearchResults(parameter);

        // An empty type list means all SearchableType values; Distinct keeps a type that is listed
        // twice from yielding its items twice.
        var types = parameter.SearchTypes.Count > 0 ? parameter.SearchTypes : Enum.GetValues<SearchableType>().ToList();
        var results = new List<CacheSearchResult>();
        foreach (var item in types.Distinct().SelectMany(GetItems))
        {
            var details = FindMatches(item, parameter);
            if (details.Count > 0)
                results.Add(new CacheSearchResult(item, details));
        }

        return new CacheSearchResults(parameter, results);
    }

    private IEnumerable<IDevOpsChangeable> GetItems(SearchableType type)
    {
        // Most branches copy the cached collection with ToList. Common macro code is the system
        // entries whose BEZ is "macrocode", and types without a branch give nothing.
        return type switch
        {
            SearchableType.CommonMacroCode => _Cache.CachedXNSystem.Where(x => x.BEZ == "macrocode"),
            SearchableType.DataKonfigs => _Cache.NewDKCacheDictionary.Values.OfType<IDevOpsChangeable>().ToList(),
            SearchableType.Formulas => _Cache.CachedFormeln.ToList(),
            SearchableType.Images => _Cache.CachedImages.ToList(),
            SearchableType.Macros => _Cache.CachedMacros.ToList(),
            SearchableType.MacroTemplates => _Cache.CachedMacroVorlagen.ToList(),
            SearchableType.Rules => _Cache.CachedRegeln.ToList(),
            SearchableType.Users => _Cache.CachedUser.ToList(),
            SearchableType.XamlSchemas => _Cache.CachedSchemaXAML.ToList(),
            // macro editor pages are searched by the page search service of the editor
            _ => [],
        };
    }

    private static List<CacheSearchResultDetail> FindMatches(IDevOpsChangeable item, CacheSearchParameter parameter)
    {
        var details = new List<CacheSearchResultDetail>();
        var identifier = item.GetIdentifier() ?? string.Empty;
        if (IsMatch(identifier, parameter))
            details.Add(new CacheSearchResultDetail(item, "Identifier", 0));

        if (parameter.SearchOnlyInIdentifier)
            return details;

        foreach (var property in item.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
        {
            // Only non-indexed string properties are read, since GetValue on an indexer would need
            // index arguments.
            if (property.PropertyType != typeof(string) || property.GetIndexParameters().Length > 0)
                continue;

            string? text;
            try
            {
                text = property.GetValue(item) as string;
            }
            catch (Exception)
            {
                // A getter that throws skips only that property, not the item or the rest of the
                // search.
                continue;
            }

            // Text equal to the identifier is skipped so that the identifier hit is not reported
            // again under another property name.
            if (string.IsNullOrEmpty(text) || text == identifier)
                continue;

            var lines = text.Split('\n');
            for (var i = 0; i < lines.Length; i++)
            {
                if (IsMatch(lines[i], parameter))
                    details.Add(new CacheSearchResultDetail(item, property.Name, i + 1));
            }
        }

        return details;
    }

    private static bool IsMatch(string text, CacheSearchParameter parameter)
    {
        // Any mode other than CaseSensitive and Regex is a case-insensitive ordinal search.
        return parameter.TextSearchMode switch
        {
            TextSearchMode.CaseSensitive => text.Contains(parameter.TextSearch, StringComparison.Ordinal),
            TextSearchMode.Regex => IsRegexMatch(text, parameter.TextSearch),
            _ => text.Contains(parameter.TextSearch, StringComparison.OrdinalIgnoreCase),
        };
    }

    private static bool IsRegexMatch(string text, string pattern)
    {
        try
        {
            // Each match may run for one second; an invalid pattern throws ArgumentException,
            // which counts as no match.
            return Regex.IsMatch(text, pattern, RegexOptions.None, TimeSpan.FromSeconds(1));
        }
        catch (ArgumentException)
        {
            return false;
        }
    }
}
