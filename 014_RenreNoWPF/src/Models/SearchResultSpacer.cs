/*
 * A search-result row that reserves vertical space of the given size.
 */
using SiMon_Common.Models;

namespace RenreNo.WPF.Models;

public class SearchResultSpacer : SearchResultItem
{
    public double Space { get; }

    public SearchResultSpacer(double space)
    {
        Space = space;
    }

    /// <summary>
    /// Returns a new 500-unit spacer on each access.
    /// </summary>
    public static SearchResultSpacer FinishSpacer => new SearchResultSpacer(500);
}
