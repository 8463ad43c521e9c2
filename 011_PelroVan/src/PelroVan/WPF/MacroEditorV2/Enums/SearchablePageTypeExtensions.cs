/*
 * Maps a data item to its search category by its runtime type.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using System;

namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public static class SearchablePageTypeExtensions
    {
        public static SearchablePageType GetSearchType(this DataItemBase dataItemBase)
        {
            // Null or any other item type falls to the discard arm and throws
            // NotSupportedException.
            return dataItemBase switch
            {
                MacroItemData => SearchablePageType.Macros,
                DataKonfigItemData => SearchablePageType.Datakonfigs,
                AnnotationItemData => SearchablePageType.Annotations,
                _ => throw new NotSupportedException(),
            };
        }
    }
}
