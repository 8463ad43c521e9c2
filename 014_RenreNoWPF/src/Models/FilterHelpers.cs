/*
 * Provides selectable filter entries for search views. The base class carries an observable
 * IsSelected flag, and two subclasses attach a cache search type or a page search type, each with
 * a readable label.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using PelroVan.WPF.MacroEditorV2.Enums;
using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Models;

public partial class FilterHelper : ObservableObject
{
    /// <summary>
    /// CommunityToolkit generates a public IsSelected property from this field, and that property
    /// raises change notification.
    /// </summary>
    [ObservableProperty] private bool _IsSelected = false;
}

public class CacheSearchTypeFilterHelper : FilterHelper
{
    public CacheSearchTypeFilterHelper(SearchableType searchableType, string readableType = null, bool preselected = true)
    {
        SearchableType = searchableType;
        // Without a label, the enum member name is used as the text.
        ReadableType = readableType ?? searchableType.ToString();
        // Entries start selected unless preselected is passed as false.
        IsSelected = preselected;
    }

    public SearchableType SearchableType { get; }
    public string ReadableType { get; }
}

public class PageSearchTypeFilterHelper : FilterHelper
{
    public PageSearchTypeFilterHelper(SearchablePageType searchableType, string readableType = null, bool preselected = true)
    {
        SearchableType = searchableType;
        ReadableType = readableType ?? searchableType.ToString();
        IsSelected = preselected;
    }

    public SearchablePageType SearchableType { get; }
    public string ReadableType { get; }
}
