/*
 * Groups XAML schema items under a header and shows them through a sorted, filterable collection
 * view. The view is the default view of GroupItems, sorted by each item's OrderKey and refreshed
 * on every collection change, so additions land in order. ApplyFilter and ResetFilter swap the
 * view's predicate and refresh it, and HasVisibleGroupItems reads the filtered result.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using SiMon_Common.Models;
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Data;

namespace RenreNo.WPF.Models
{
    /// <summary>
    /// Represents a single group item, schemaized by its header. E.g., all XAML schemata whose file name start with the header are assigned to this group.
    /// </summary>
    [DebuggerDisplay("{Header}, Visible: {IsHeaderVisible}, Count: {GroupItems.Count}")]
    public partial class XamlSchemaGroup : XamlSchemaItemBase
    {
        /// <summary>
        /// A header change also notifies OrderKey, which returns the header, so anything sorting on
        /// OrderKey sees the new value.
        /// </summary>
        [ObservableProperty]
        [NotifyPropertyChangedFor(nameof(OrderKey))]
        private string _Header = "";

        [ObservableProperty]
        private bool _AreItemsVisible = true;
        [ObservableProperty]
        private bool _IsHeaderVisible = true;
        public TagHelper? TagHelper { get; set; } = null;

        public ObservableCollection<XamlSchemaItem> GroupItems { get; } = [];

        public ICollectionView GroupItemsView { get; }

        /// <summary>
        /// Follows the current filter but raises no notification, so readers must query it again
        /// after ApplyFilter or ResetFilter.
        /// </summary>
        public bool HasVisibleGroupItems => GroupItemsView?.IsEmpty == false;

        public override string OrderKey => Header;

        public override bool IsGroup => true;

        public XamlSchemaGroup(string header)
        {
            Header = header;
            // GetDefaultView hands every caller the same view of this collection, so the sort and
            // filter set here also apply to bindings made directly to GroupItems.
            GroupItemsView = CollectionViewSource.GetDefaultView(GroupItems);
            GroupItemsView.SortDescriptions.Add(new(nameof(OrderKey), ListSortDirection.Ascending));
            GroupItems.CollectionChanged += GroupItems_CollectionChanged;
        }

        private void GroupItems_CollectionChanged(object? sender, NotifyCollectionChangedEventArgs e)
        {
            GroupItemsView?.Refresh();
        }

        public void ApplyFilter(Func<clsSchemaXAML, bool> schemaFilterFunc)
        {
            if (GroupItemsView is null)
                return;

            bool filter(object x)
            {
                // Any object that isn't a schema item is hidden.
                if (x is not XamlSchemaItem si)
                    return false;

                return schemaFilterFunc(si.XamlSchema);
            }

            GroupItemsView.Filter = filter;
            GroupItemsView.Refresh();
        }

        public void ResetFilter()
        {
            if (GroupItemsView is null)
                return;

            // An accept-all predicate rather than null, leaving every item visible.
            GroupItemsView.Filter = _ => true;
            GroupItemsView.Refresh();
        }
    }
}
