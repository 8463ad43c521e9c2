/*
 * Picks the data template for a cache analysis view. SelectTemplate maps an
 * EditorCacheAnalysisViews value to one of four template properties that are set from outside, and
 * falls back to an empty template whenever nothing fits.
 */
using PelroVan.WPF.MacroEditorV2.Enums;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.DataTemplateSelectors
{
    public class EditorCacheAnalysisWindowSelector : DataTemplateSelector
    {
        public DataTemplate IssuesTemplate { get; set; }

        public DataTemplate DKsTemplate { get; set; }

        public DataTemplate MacrosTemplate { get; set; }

        public DataTemplate CacheContentTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Any item that is not an EditorCacheAnalysisViews value, including null, gets a new
            // empty template.
            if (item is not EditorCacheAnalysisViews view) return new DataTemplate();

            // An enum value not listed here falls back to the cache content template.
            DataTemplate result = view switch
            {
                EditorCacheAnalysisViews.CacheContent => CacheContentTemplate,
                EditorCacheAnalysisViews.Issues => IssuesTemplate,
                EditorCacheAnalysisViews.DKs => DKsTemplate,
                EditorCacheAnalysisViews.Macros => MacrosTemplate,
                _ => CacheContentTemplate
            };

            // A template property that was never set yields null here, so a new empty DataTemplate
            // is returned instead of null.
            return result ?? new DataTemplate();
        }
    }
}
