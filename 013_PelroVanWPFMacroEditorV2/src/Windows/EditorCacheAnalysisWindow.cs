/*
 * Builds a cache-analysis window entirely in code. The constructor first creates the view model
 * from the two caches, the name generator and the optional evaluator. It then fills a tab control
 * with three list tabs and two read-only text tabs, each bound by property name to that view
 * model. All three list tabs bind their selection two-way to the same CurrentSelectedItem
 * property, so a pick in any list replaces the one shared selection. When goToIssues is true, the
 * window opens on the Issues tab.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using MahApps.Metro.Controls;
using PelroVan.WPF.MacroEditorV2.Business;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Windows
{
    /// <summary>
    /// Analysis of an editor cache (data points, macros, trigger macros, cache content, issues), shown by an
    /// <see cref="EditorCacheAnalysisViewModel"/>.
    /// </summary>
    public class EditorCacheAnalysisWindow : MetroWindow
    {
        public EditorCacheAnalysisWindow(clsCacheBase simonCache, EditorItemCache itemCache, IEditorMacroSNameGenerator sNameGenerator,
            IEditorResultEvaluator? evaluator = null, bool goToIssues = true)
        {
            Title = "Cache analysis";
            Width = 1000;
            Height = 700;
            // The bindings made below name only a path and no Source, so they resolve against this
            // DataContext, which the tabs inherit from the window.
            DataContext = new EditorCacheAnalysisViewModel(simonCache, itemCache, sNameGenerator, evaluator, goToIssues);

            TabControl tabs = new();
            tabs.Items.Add(CreateTab("Datakonfigs", new Binding("DKView")));
            tabs.Items.Add(CreateTab("Macros", new Binding("MacroView")));
            tabs.Items.Add(CreateTab("Trigger macros", new Binding("TriggerMacroView")));
            tabs.Items.Add(CreateTextTab("Cache content", new Binding("CacheContent")));
            tabs.Items.Add(CreateTextTab("Issues", new Binding("IssuesContent")));
            // Index 4 is the fifth tab added, Issues; changing the order of the Add calls above
            // changes which tab this selects.
            if (goToIssues) tabs.SelectedIndex = 4;
            Content = tabs;
        }

        /// <summary>
        /// The header is fixed text; the list's items come from the given binding, and its
        /// selection always goes to CurrentSelectedItem.
        /// </summary>
        private static TabItem CreateTab(string header, Binding itemsBinding)
        {
            ListBox list = new();
            list.SetBinding(ItemsControl.ItemsSourceProperty, itemsBinding);
            list.SetBinding(Selector.SelectedItemProperty, new Binding("CurrentSelectedItem") { Mode = BindingMode.TwoWay });
            return new TabItem { Header = header, Content = list };
        }

        private static TabItem CreateTextTab(string header, Binding textBinding)
        {
            // Long texts wrap at the tab's width and get a vertical scrollbar only when they
            // overflow; the user can select the text but not edit it.
            TextBox text = new() { IsReadOnly = true, VerticalScrollBarVisibility = ScrollBarVisibility.Auto, TextWrapping = TextWrapping.Wrap };
            text.SetBinding(TextBox.TextProperty, textBinding);
            return new TabItem { Header = header, Content = text };
        }
    }
}
