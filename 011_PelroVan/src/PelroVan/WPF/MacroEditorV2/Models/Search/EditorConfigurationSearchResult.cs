using OneOf;
using SiMon_Common.ReturnValues;
using SiMon_Common.Models;

namespace PelroVan.WPF.MacroEditorV2.Models.Search;

/// <summary>
/// One search result per configuration, either the global one or a single page.
/// </summary>
public class EditorConfigurationSearchResult : SearchResultItem
{
  /// <summary>
  /// Indicates whether the configuration is global (<see langword="true"/>)
  /// or from a specific <see cref="EditorPage"/> (<see langword="false"/>).
  /// </summary>
  public bool GlobalConfiguration { get; set; }
  /// <summary>
  /// Page from which the configuration comes, if <see cref="GlobalConfiguration"/> is <see langword="false"/>.
  /// </summary>
  public EditorPage? Page { get; set; }
  /// <summary>
  /// User-friendly name. Can be either the page name, or indicate the global configuration.
  /// </summary>
  public string DisplayName
  {
    get
    {
      // When not global, a missing Page shows "Unknown page" rather than failing.
      return GlobalConfiguration ? "Global configuration" : (Page?.PageHeader ?? "Unknown page");
    }
  }
  /// <summary>
  /// Search results for the configuration items.
  /// </summary>
  public required EditorItemCacheSearchResults Results { get; init; }
  /// <summary>
  /// Search options.
  /// </summary>
  public required PageSearchOptions Options { get; init; }
}

/// <summary>
/// Any single result from querying a single <see cref="EditorItemCache"/>.
/// </summary>
[GenerateOneOf]
public partial class SingleConfigurationSearchResult : OneOfBase<EditorConfigurationSearchResult, NoResult, FailedToLoad>;


/// <summary>
/// Container for searching results from a specific <see cref="EditorItemCache"/>.
/// </summary>
public class EditorItemCacheSearchResults
{
  /// <summary>
  /// The items that fit in the criteria.
  /// </summary>
  public List<EditorItemCacheSearchResult> FoundItems { get; } = [];
}
