using PelroVan.WPF.MacroEditorV2.Enums;
using SiMon_Common.Models;
using System.Collections.Generic;
using System.Linq;

namespace PelroVan.WPF.MacroEditorV2.Models.Search;

/// <summary>
/// Result for one editor item; Details lists the property names that matched.
/// </summary>
public class EditorItemCacheSearchResult(DataItemBase item) : SearchResultItem
{
  public EditorItemCacheSearchResult(DataItemBase item,
    IEnumerable<EditorItemCacheSearchResultDetail> details) : this(item)
  {
    Details.AddRange(details);
  }

  /// <summary>
  /// Builds a result with no details, so HasResults is false.
  /// </summary>
  public static EditorItemCacheSearchResult Empty(DataItemBase item) => new(item);

  /// <summary>
  /// Editor item found from search.
  /// </summary>
  public DataItemBase Item { get; } = item;
  /// <summary>
  /// Search options used in the search.
  /// </summary>
  public PageSearchOptions? Options { get; set; }
  /// <summary>
  /// Parent of the item. Used for indicating location in a page from search.
  /// </summary>
  public EditorPageWrapper? Parent { get; set; }
  /// <summary>
  /// Indicates whether this specific item had search results.
  /// </summary>
  public bool HasResults => Details.Count > 0;


  public List<EditorItemCacheSearchResultDetail> Details { get; } = [];
  /// <summary>
  /// Worked out from Item on every read rather than stored.
  /// </summary>
  public SearchablePageType ItemType => Item.GetSearchType();

  /// <summary>
  /// Preview to show to user.
  /// </summary>
  public string ContentPreview
  {
    get
    {
      return Item switch
      {
        MacroItemData i => i.DisplayName,
        DataKonfigItemData i => i.DisplayName,
        AnnotationItemData i => RemoveNewLines(LimitToCharacters(i.AnnotationString, 30)),
        _ => "",
      };
    }
  }

  /// <summary>
  /// Replaces all newlines with spaces.
  /// </summary>
  /// <param name="value"></param>
  /// <returns></returns>
  private static string? RemoveNewLines(string? value)
  {
    if (value is null) return value;
    // "\r\n" is replaced before "\n" so that each Windows line break becomes one space and not
    // two.
    value = value.Replace("\r\n", " ");
    value = value.Replace("\n", " ");
    return value;
  }

  /// <summary>
  /// Limits the value to no more than provided amount of characters.
  /// </summary>
  /// <param name="value"></param>
  /// <param name="amount"></param>
  /// <returns></returns>
  private static string? LimitToCharacters(string? value, int amount = 30)
  {
    // Null passes through unchanged rather than throwing.
    if (value is null) return value;
    if (value.Length <= amount) return value;
    // Keeps the first amount characters; a 45-character value with amount 30 returns its first 30.
    return value[..amount];
  }
}




public record ItemAndSearchPropertyValues(DataItemBase Item, IEnumerable<PropertyAndValue> Properties);
