/*
 * Records the name of one property that matched in a search.
 */
namespace PelroVan.WPF.MacroEditorV2.Models.Search;

public class EditorItemCacheSearchResultDetail(string propertyName)
{
  public string PropertyName { get; } = propertyName;
}
