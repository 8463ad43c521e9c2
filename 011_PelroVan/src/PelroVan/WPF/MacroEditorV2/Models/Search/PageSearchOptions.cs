using PelroVan.WPF.MacroEditorV2.Enums;
using SiMon_Common.Enums;
using SiMon_Common.Services;

namespace PelroVan.WPF.MacroEditorV2.Models.Search;

/// <summary>
/// Options for search service.
/// </summary>
public class PageSearchOptions : SearchServiceOptions
{
  #region Search item options
  /// <summary>
  /// Indicates whether to search only from identifiers.
  /// </summary>
  public bool OnlyIdentifiers { get; set; } = true;
  /// <summary>
  /// Indicates whether to include <see cref="Enums.SearchablePageType.DataKonfigItemData"/> in search.
  /// </summary>
  public bool SearchDatakonfigs { get; set; } = true;
  /// <summary>
  /// Indicates whether to include <see cref="Enums.SearchablePageType.MacroItemData"/> in search.
  /// </summary>
  public bool SearchMacros { get; set; } = true;
  /// <summary>
  /// Indicates whether to include <see cref="Enums.SearchablePageType.AnnotationItemData"/> in search.
  /// </summary>
  public bool SearchAnnotations { get; set; } = true;
  #endregion
  /// <summary>
  /// Indicates whether to show restricted pages.
  /// </summary>
  public bool ShowRestrictedPages { get; set; } = false;
}
