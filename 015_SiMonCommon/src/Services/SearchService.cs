using SiMon_Common.Interfaces.Services;
using System.Text.RegularExpressions;

namespace SiMon_Common.Services;

/// <summary>
/// The SearchService class represents a service that performs search operations based on search options.
/// </summary>
/// <remarks>
/// This class provides methods for performing search operations based on search options.
/// The SearchService class supports searching by string functions or regular expressions.
/// </remarks>
public class SearchService
{
    /// <summary>
    /// Chosen once in the constructor, so later changes to the options object do not affect this
    /// instance.
    /// </summary>
    private readonly Func<string, bool> _CompareFunction;
    public SearchService(SearchServiceOptions options)
    {
        if (options.SearchStringIsRegex)
        {
            // The pattern is compiled here, so an invalid regular expression throws from the
            // constructor rather than from Matches.
            var regex = options.CaseSensitive
                ? new Regex(options.SearchString)
                : new Regex(options.SearchString, RegexOptions.IgnoreCase);

            _CompareFunction = regex.IsMatch;
        }
        else
        {
            _CompareFunction = options.CaseSensitive
                ? searchExpression => searchExpression.Contains(options.SearchString, StringComparison.InvariantCulture)
                : searchExpression => searchExpression.Contains(options.SearchString, StringComparison.InvariantCultureIgnoreCase);
        }
    }

    /// <summary>
    /// A null content never matches and is not passed to the compare function.
    /// </summary>
    public bool Matches(string? content) => content is not null && _CompareFunction.Invoke(content);
}
