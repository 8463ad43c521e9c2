/*
 * A search-result row that shows a header text and an item count, which defaults to 0.
 */
using SiMon_Common.Models;

namespace RenreNo.WPF.Models;

public class SearchResultHeaderItem : SearchResultItem
{
    public string Header { get; }
    public int ItemCount { get; }

    public SearchResultHeaderItem(string header, int itemCount = 0)
    {
        Header = header;
        ItemCount = itemCount;
    }
}
